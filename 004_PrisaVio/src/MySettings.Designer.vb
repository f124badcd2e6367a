Option Strict On
Option Explicit On

Namespace My

<Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.11.0.0"),  _
 Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
Partial Friend NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase
    
    Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)
    
    Public Shared ReadOnly Property [Default]() As MySettings
        Get
            Return defaultInstance
        End Get
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Unset")>  _
    Public Property Language() As Global.PrisaVio.Localization.Languages
        Get
            Return CType(Me("Language"),Global.PrisaVio.Localization.Languages)
        End Get
        Set
            Me("Language") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Sunday")>  _
    Public Property FirstDayOfWeek() As Global.System.DayOfWeek
        Get
            Return CType(Me("FirstDayOfWeek"),Global.System.DayOfWeek)
        End Get
        Set
            Me("FirstDayOfWeek") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0.25")>  _
    Public Property MinimumPauseLengthAsDecimalHours() As Double
        Get
            Return CType(Me("MinimumPauseLengthAsDecimalHours"),Double)
        End Get
        Set
            Me("MinimumPauseLengthAsDecimalHours") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property LastExportPath() As String
        Get
            Return CType(Me("LastExportPath"),String)
        End Get
        Set
            Me("LastExportPath") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property LastMachineExportPath() As String
        Get
            Return CType(Me("LastMachineExportPath"),String)
        End Get
        Set
            Me("LastMachineExportPath") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property LastPWDFileImportLocation() As String
        Get
            Return CType(Me("LastPWDFileImportLocation"),String)
        End Get
        Set
            Me("LastPWDFileImportLocation") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property UseCustomTemplate() As Boolean
        Get
            Return CType(Me("UseCustomTemplate"),Boolean)
        End Get
        Set
            Me("UseCustomTemplate") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property CustomTemplatePath() As String
        Get
            Return CType(Me("CustomTemplatePath"),String)
        End Get
        Set
            Me("CustomTemplatePath") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("DecimalHours")>  _
    Public Property DurationHourDisplay() As Global.PrisaVio.HourDisplay
        Get
            Return CType(Me("DurationHourDisplay"),Global.PrisaVio.HourDisplay)
        End Get
        Set
            Me("DurationHourDisplay") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property FTPConfigFilePath() As String
        Get
            Return CType(Me("FTPConfigFilePath"),String)
        End Get
        Set
            Me("FTPConfigFilePath") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("1")>  _
    Public Property ExpectedVsApprovedWeeklyHoursThreshold() As Double
        Get
            Return CType(Me("ExpectedVsApprovedWeeklyHoursThreshold"),Double)
        End Get
        Set
            Me("ExpectedVsApprovedWeeklyHoursThreshold") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("15")>  _
    Public Property MaximumPauseShakeThreshold() As Integer
        Get
            Return CType(Me("MaximumPauseShakeThreshold"),Integer)
        End Get
        Set
            Me("MaximumPauseShakeThreshold") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property DockSettings() As String
        Get
            Return CType(Me("DockSettings"),String)
        End Get
        Set
            Me("DockSettings") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property LastMapLayer() As String
        Get
            Return CType(Me("LastMapLayer"),String)
        End Get
        Set
            Me("LastMapLayer") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property DataLocation() As String
        Get
            Return CType(Me("DataLocation"),String)
        End Get
        Set
            Me("DataLocation") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Public Property RecentDataLocations() As Global.System.Collections.Specialized.StringCollection
        Get
            Return CType(Me("RecentDataLocations"),Global.System.Collections.Specialized.StringCollection)
        End Get
        Set
            Me("RecentDataLocations") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property IsDistanceColumnVisible() As Boolean
        Get
            Return CType(Me("IsDistanceColumnVisible"),Boolean)
        End Get
        Set
            Me("IsDistanceColumnVisible") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property IsWorksiteColumnVisible() As Boolean
        Get
            Return CType(Me("IsWorksiteColumnVisible"),Boolean)
        End Get
        Set
            Me("IsWorksiteColumnVisible") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property IsOperatorColumnVisible() As Boolean
        Get
            Return CType(Me("IsOperatorColumnVisible"),Boolean)
        End Get
        Set
            Me("IsOperatorColumnVisible") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property IsClientColumnVisible() As Boolean
        Get
            Return CType(Me("IsClientColumnVisible"),Boolean)
        End Get
        Set
            Me("IsClientColumnVisible") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property IsCommentColumnVisible() As Boolean
        Get
            Return CType(Me("IsCommentColumnVisible"),Boolean)
        End Get
        Set
            Me("IsCommentColumnVisible") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Public Property DataColumnIndices() As Global.System.Collections.Specialized.StringCollection
        Get
            Return CType(Me("DataColumnIndices"),Global.System.Collections.Specialized.StringCollection)
        End Get
        Set
            Me("DataColumnIndices") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property IsDayColumnVisible() As Boolean
        Get
            Return CType(Me("IsDayColumnVisible"),Boolean)
        End Get
        Set
            Me("IsDayColumnVisible") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property IsDateColumnVisible() As Boolean
        Get
            Return CType(Me("IsDateColumnVisible"),Boolean)
        End Get
        Set
            Me("IsDateColumnVisible") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property IsEventColumnVisible() As Boolean
        Get
            Return CType(Me("IsEventColumnVisible"),Boolean)
        End Get
        Set
            Me("IsEventColumnVisible") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property IsStartColumnVisible() As Boolean
        Get
            Return CType(Me("IsStartColumnVisible"),Boolean)
        End Get
        Set
            Me("IsStartColumnVisible") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property IsDurationColumnVisible() As Boolean
        Get
            Return CType(Me("IsDurationColumnVisible"),Boolean)
        End Get
        Set
            Me("IsDurationColumnVisible") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property IsPaidColumnVisible() As Boolean
        Get
            Return CType(Me("IsPaidColumnVisible"),Boolean)
        End Get
        Set
            Me("IsPaidColumnVisible") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("190")>  _
    Public Property WeekColumnWidth() As Double
        Get
            Return CType(Me("WeekColumnWidth"),Double)
        End Get
        Set
            Me("WeekColumnWidth") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property AutoSplitDayOnImport() As Boolean
        Get
            Return CType(Me("AutoSplitDayOnImport"),Boolean)
        End Get
        Set
            Me("AutoSplitDayOnImport") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property PaidUnpaidDependingOnPausesDetected() As Boolean
        Get
            Return CType(Me("PaidUnpaidDependingOnPausesDetected"),Boolean)
        End Get
        Set
            Me("PaidUnpaidDependingOnPausesDetected") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property IsMaxApprobationUnlocked() As Boolean
        Get
            Return CType(Me("IsMaxApprobationUnlocked"),Boolean)
        End Get
        Set
            Me("IsMaxApprobationUnlocked") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("LastDate")>  _
    Public Property MachineTreeViewSortType() As Global.PrisaVio.TreeView.SortType
        Get
            Return CType(Me("MachineTreeViewSortType"),Global.PrisaVio.TreeView.SortType)
        End Get
        Set
            Me("MachineTreeViewSortType") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("0")>  _
    Public Property WeekNumberAjustment() As Integer
        Get
            Return CType(Me("WeekNumberAjustment"),Integer)
        End Get
        Set
            Me("WeekNumberAjustment") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property PortailVALVOBEXUsername() As String
        Get
            Return CType(Me("PortailVALVOBEXUsername"),String)
        End Get
        Set
            Me("PortailVALVOBEXUsername") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property PortailVALVOBEXPassword() As String
        Get
            Return CType(Me("PortailVALVOBEXPassword"),String)
        End Get
        Set
            Me("PortailVALVOBEXPassword") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property LinearChartShowSpeed() As Boolean
        Get
            Return CType(Me("LinearChartShowSpeed"),Boolean)
        End Get
        Set
            Me("LinearChartShowSpeed") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
    Public Property ChartsShowBattery() As Boolean
        Get
            Return CType(Me("ChartsShowBattery"),Boolean)
        End Get
        Set
            Me("ChartsShowBattery") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property PortailVALVOBEXLastPWD() As String
        Get
            Return CType(Me("PortailVALVOBEXLastPWD"),String)
        End Get
        Set
            Me("PortailVALVOBEXLastPWD") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Public Property PortailVALVOBEXLastMachineIDs() As Global.System.Collections.Specialized.StringCollection
        Get
            Return CType(Me("PortailVALVOBEXLastMachineIDs"),Global.System.Collections.Specialized.StringCollection)
        End Get
        Set
            Me("PortailVALVOBEXLastMachineIDs") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property LinearChartShowVibration() As Boolean
        Get
            Return CType(Me("LinearChartShowVibration"),Boolean)
        End Get
        Set
            Me("LinearChartShowVibration") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("#FF00FF")>  _
    Public Property BatteryColor() As String
        Get
            Return CType(Me("BatteryColor"),String)
        End Get
        Set
            Me("BatteryColor") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("<?xml version=""1.0"" encoding=""utf-16""?>"&Global.Microsoft.VisualBasic.ChrW(13)&Global.Microsoft.VisualBasic.ChrW(10)&"<ArrayOfString xmln"& _ 
        "s:xsd=""http://www.w3.org/2001/XMLSchema"" xmlns:xsi=""http://www.w3.org/2001/XMLS"& _ 
        "chema-instance"">"&Global.Microsoft.VisualBasic.ChrW(13)&Global.Microsoft.VisualBasic.ChrW(10)&"  <string>Event</string>"&Global.Microsoft.VisualBasic.ChrW(13)&Global.Microsoft.VisualBasic.ChrW(10)&"  <st"& _ 
        "ring>Start</string>"&Global.Microsoft.VisualBasic.ChrW(13)&Global.Microsoft.VisualBasic.ChrW(10)&"  <string>Duration</string>"&Global.Microsoft.VisualBasic.ChrW(13)&Global.Microsoft.VisualBasic.ChrW(10)&"  <s"& _ 
        "tring>Payable</string>"&Global.Microsoft.VisualBasic.ChrW(13)&Global.Microsoft.VisualBasic.ChrW(10)&"  <string>Comment</string>"&Global.Microsoft.VisualBasic.ChrW(13)&Global.Microsoft.VisualBasic.ChrW(10)&"</ArrayOfSt"& _ 
        "ring>")>  _
    Public Property ExportedColumns() As Global.System.Collections.Specialized.StringCollection
        Get
            Return CType(Me("ExportedColumns"),Global.System.Collections.Specialized.StringCollection)
        End Get
        Set
            Me("ExportedColumns") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("#4158B1")>  _
    Public Property VibrationColor() As String
        Get
            Return CType(Me("VibrationColor"),String)
        End Get
        Set
            Me("VibrationColor") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("#FFA500")>  _
    Public Property SpeedColor() As String
        Get
            Return CType(Me("SpeedColor"),String)
        End Get
        Set
            Me("SpeedColor") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("#FF0000")>  _
    Public Property NoDataColor() As String
        Get
            Return CType(Me("NoDataColor"),String)
        End Get
        Set
            Me("NoDataColor") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("True")>  _
    Public Property IsFlagColumnVisible() As Boolean
        Get
            Return CType(Me("IsFlagColumnVisible"),Boolean)
        End Get
        Set
            Me("IsFlagColumnVisible") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("10")>  _
    Public Property MaximumPauseSpeedThreshold() As Integer
        Get
            Return CType(Me("MaximumPauseSpeedThreshold"),Integer)
        End Get
        Set
            Me("MaximumPauseSpeedThreshold") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Vibration")>  _
    Public Property PauseDetectionType() As Global.PrisaVio.Config.PauseDetectionType
        Get
            Return CType(Me("PauseDetectionType"),Global.PrisaVio.Config.PauseDetectionType)
        End Get
        Set
            Me("PauseDetectionType") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property LastExportPathPoints() As String
        Get
            Return CType(Me("LastExportPathPoints"),String)
        End Get
        Set
            Me("LastExportPathPoints") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("Prod")>  _
    Public Property PortailVALVOBEXEnvironment() As Global.PrisaVio.PortailVALVOBEXManager.Environment
        Get
            Return CType(Me("PortailVALVOBEXEnvironment"),Global.PrisaVio.PortailVALVOBEXManager.Environment)
        End Get
        Set
            Me("PortailVALVOBEXEnvironment") = value
        End Set
    End Property
    
    <Global.System.Configuration.UserScopedSettingAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Configuration.DefaultSettingValueAttribute("")>  _
    Public Property UpdateLocation() As String
        Get
            Return CType(Me("UpdateLocation"),String)
        End Get
        Set
            Me("UpdateLocation") = value
        End Set
    End Property
End Class

End Namespace

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.PrisaVio.My.MySettings
            Get
                Return Global.PrisaVio.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
