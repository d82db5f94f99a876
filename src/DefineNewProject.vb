''' <summary>
''' The form of Start New Project, whose command is not part of this program. Only its type
''' is used here, by the holder HMSNewProjectForms, so it is a plain empty form.
''' </summary>
Public Class DefineNewProject
    Inherits System.Windows.Forms.Form
End Class
