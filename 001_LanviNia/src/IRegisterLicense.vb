' Lets a license view perform registration when WndLicense's register button is clicked.
Namespace LanviNia
Public Interface IRegisterLicense
    Sub RegisterLicense()
End Interface
End Namespace
