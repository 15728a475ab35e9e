''' <summary>
''' A class with no members declared here, only its name.
''' </summary>
Public Class HTMLViewer
End Class
