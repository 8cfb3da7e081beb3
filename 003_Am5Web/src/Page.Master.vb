''' <summary>
''' Empty class named Am5Page, declaring no members of its own.
''' </summary>
Public Class Am5Page

End Class
