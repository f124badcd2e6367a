Namespace Management
Partial Public Class WndWorksites
    
    '''<summary>
    '''dataGrid Field
    '''</summary>
    Friend WithEvents dataGrid As Global.System.Windows.Controls.DataGrid
    
    '''<summary>
    '''clmName Field
    '''</summary>
    Friend WithEvents clmName As Global.System.Windows.Controls.DataGridTemplateColumn
    
    '''<summary>
    '''btnImportMachineWorksites Field
    '''</summary>
    Friend WithEvents btnImportMachineWorksites As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''btnShowQRCode Field
    '''</summary>
    Friend WithEvents btnShowQRCode As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''btnConfirmer Field
    '''</summary>
    Friend WithEvents btnConfirmer As Global.System.Windows.Controls.Button
    
    '''<summary>
    '''btnAnnuler Field
    '''</summary>
    Friend WithEvents btnAnnuler As Global.System.Windows.Controls.Button
    
End Class
End Namespace
