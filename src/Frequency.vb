''' <summary>
''' Main holds a field of this type (dlgFrequency); nothing opens it, so it is an empty form.
''' </summary>
Public Class Frequency
    Inherits System.Windows.Forms.Form
End Class
