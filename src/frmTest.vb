''' <summary>
''' No handlers here; the button and label come from the designer file.
''' </summary>
Public Class frmTest

End Class
