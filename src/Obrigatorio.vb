''' <summary>
''' Attribute carrying one public flag, propriedadeObrigatoria, which starts out True.
''' </summary>
Public Class Obrigatorio
    Inherits Attribute
    Public propriedadeObrigatoria As Boolean = True
End Class
