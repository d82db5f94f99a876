''' <summary>
''' A file chooser that no command of this program opens. Only its type is used here, by the
''' holder HMSSelectFileForms, so it is a plain empty form.
''' </summary>
Public Class SelectFileLocation
    Inherits System.Windows.Forms.Form
End Class
