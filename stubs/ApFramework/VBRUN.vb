' Stand-in for VBRUN (the Visual Basic 6 runtime type library): the form show mode.

Namespace VBRUN

    Public Enum FormShowConstants
        vbModeless = 0
        vbModal = 1
    End Enum

End Namespace
