''' <summary>Base of the partial closure screen; the screen uses none of its members.</summary>
Public Class ConfigurationLayer
End Class
