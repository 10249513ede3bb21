''' <summary>
''' Declares the frmProgress class, which defines no members of its own.
''' </summary>
Public Class frmProgress

End Class
