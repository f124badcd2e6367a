Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("EvneTia.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Adjustment.
        '''</summary>
        Friend ReadOnly Property Adjustment() As String
            Get
                Return ResourceManager.GetString("Adjustment", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Un-Approved - Need final approval.
        '''</summary>
        Friend ReadOnly Property ApprobationPending() As String
            Get
                Return ResourceManager.GetString("ApprobationPending", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Approved.
        '''</summary>
        Friend ReadOnly Property Approved() As String
            Get
                Return ResourceManager.GetString("Approved", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Excluded - paid but not approved.
        '''</summary>
        Friend ReadOnly Property Excluded() As String
            Get
                Return ResourceManager.GetString("Excluded", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Un-Approved - Final approval received.
        '''</summary>
        Friend ReadOnly Property FinalApproval() As String
            Get
                Return ResourceManager.GetString("FinalApproval", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to No Data.
        '''</summary>
        Friend ReadOnly Property NoData() As String
            Get
                Return ResourceManager.GetString("NoData", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Not Approved.
        '''</summary>
        Friend ReadOnly Property NotApproved() As String
            Get
                Return ResourceManager.GetString("NotApproved", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Paid.
        '''</summary>
        Friend ReadOnly Property Paid() As String
            Get
                Return ResourceManager.GetString("Paid", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to unable to find named range.
        '''</summary>
        Friend ReadOnly Property UnableToFindNamedRange() As String
            Get
                Return ResourceManager.GetString("UnableToFindNamedRange", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to unable to find sheet.
        '''</summary>
        Friend ReadOnly Property UnableToFindSheet() As String
            Get
                Return ResourceManager.GetString("UnableToFindSheet", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to unable to overwrite the existing file.
        '''</summary>
        Friend ReadOnly Property UnableToOverwriteTheExistingFile() As String
            Get
                Return ResourceManager.GetString("UnableToOverwriteTheExistingFile", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to unable to replace the file.
        '''</summary>
        Friend ReadOnly Property UnableToReplaceTheFile() As String
            Get
                Return ResourceManager.GetString("UnableToReplaceTheFile", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Unpaid.
        '''</summary>
        Friend ReadOnly Property Unpaid() As String
            Get
                Return ResourceManager.GetString("Unpaid", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to The text must not exceed {0} characters..
        '''</summary>
        Friend ReadOnly Property TextMustNotExceed() As String
            Get
                Return ResourceManager.GetString("TextMustNotExceed", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to The value must be a number between {0} and {1}..
        '''</summary>
        Friend ReadOnly Property ValueMustBeANumberBetween() As String
            Get
                Return ResourceManager.GetString("ValueMustBeANumberBetween", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Year {0} Week {1}.
        '''</summary>
        Friend ReadOnly Property YearWeekFormat() As String
            Get
                Return ResourceManager.GetString("YearWeekFormat", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
