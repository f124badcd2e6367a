' A dialog for typing a single text value or picking one from an editable combo box that lists
' earlier values. The constructor stores the title, icon, suggestions and current value before
' InitializeComponent, so the bindings see them on first load. On OK, an empty value is refused
' unless the caller allowed it. On load, the combo box's inner text box gets focus with its text
' selected.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports PrisaVio.WPF

Namespace Data

    Public Class WndEditEventValue
        Inherits DialogWindow
        Implements INotifyPropertyChanged

        Public Sub New(title As String, icon As Media.Imaging.BitmapImage, currentValue As String, existingValues As IEnumerable(Of String), allowNullValue As Boolean)

            Me.Title = title
            Me.Icon = icon

            ' Nothing and empty entries are dropped so the list has no blank suggestions. ToList
            ' takes a snapshot, and existingValues must not be Nothing.
            Me._ExistingValues = existingValues.Where(Function(v) Not String.IsNullOrEmpty(v)).ToList
            Me._value = currentValue
            ' This flag is read only by btnOK_Click and decides whether an empty result can be
            ' confirmed.
            Me._allowNullValue = allowNullValue

            ' Cet appel est requis par le concepteur.
            InitializeComponent()
        End Sub

        Private ReadOnly _allowNullValue As Boolean

        Public ReadOnly Property ExistingValues As List(Of String)

        Public Property Value As String
            Get
                Return _value
            End Get
            Set(value As String)
                _value = value
                ' The literal "Value" must match the property name, or bindings will not refresh.
                RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs("Value"))
            End Set
        End Property
        Private _value As String

        Private Sub btnOK_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnOK.Click
            ' IsNullOrEmpty treats Nothing and an empty string alike, so both are refused when
            ' nulls are not allowed.
            If Not _allowNullValue AndAlso String.IsNullOrEmpty(Me.Value) Then
                MessageBox.Show(Me, My.Resources.Resources.YouMustSpecifyTheValue, Me.Title, MessageBoxButton.OK, MessageBoxImage.Information)
                ' The window stays open so the user can enter a value.
                Exit Sub
            End If
            Me.DialogResult = True
            Me.Close()
        End Sub

        Private Sub btnCancel_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnCancel.Click
            Me.DialogResult = False
            Me.Close()
        End Sub

        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' There is no Handles clause, so this runs only if the XAML attaches it to Loaded. By then
        ''' the combo box template has been applied.
        ''' </summary>
        Private Sub WndEditEventType_OnLoaded(sender As Object, e As Windows.RoutedEventArgs)
            ' Mettre le focus sur le TextBox, et sélectionner le contenu
            Dim TextBox As TextBox = CType(Me.cboValue.FindChild("PART_EditableTextBox", GetType(TextBox)), TextBox)
            ' This depends on the combo box being editable, since PART_EditableTextBox exists only
            ' in that template.
            TextBox.Focus()
            TextBox.SelectAll()
        End Sub

    End Class

End Namespace
