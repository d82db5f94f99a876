''' <summary>
''' A folder chooser that no command of this program opens. Only its type is used here, by
''' the holder HMSSelectDirectoryForms, so it is a plain empty form.
''' </summary>
Public Class SelectDirectory
    Inherits System.Windows.Forms.Form
End Class
