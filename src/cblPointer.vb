''' <summary>
''' Holds a Single position, a color and a current flag, all set by the constructor and writable
''' later.
''' </summary>
Class cblPointer
    Sub New(ByVal pt As Single, ByVal c As System.Drawing.Color, ByVal IsCurr As Boolean)
        pPos = pt
        pColor = c
        pIsCurr = IsCurr
    End Sub
    Property pPos As Single
    Property pColor As System.Drawing.Color
    Property pIsCurr As Boolean
End Class
