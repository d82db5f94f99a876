''' <summary>
''' The form of the Muskingum-Cunge routing parameters, whose command is not part of this
''' program. Only its type is used here, by the holder HMSMuskingumForms: a plain empty form.
''' </summary>
Public Class MuskingumParam
    Inherits System.Windows.Forms.Form
End Class
