''' <summary>
''' The project chooser of Generate Project and Remove Project, commands that are not part of
''' this program. Only its type is used here, by the holder HMSSelectProjectForms: a plain empty form.
''' </summary>
Public Class SelectProject
    Inherits System.Windows.Forms.Form
End Class
