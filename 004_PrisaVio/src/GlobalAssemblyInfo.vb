Imports System.Resources

' General Information about an assembly is controlled through the following 
' set of attributes. Change these attribute values to modify the information
' associated with an assembly.
<Assembly: System.Resources.NeutralResourcesLanguage("en")> 
' The tests reach the program's settings (My.Settings), which are Friend.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Tests")>
