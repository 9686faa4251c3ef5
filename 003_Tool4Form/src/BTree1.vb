Namespace Global.BTree1
    ''' <summary>
    ''' An item of a Table; Compare orders it against another item: negative, 0 or positive.
    ''' </summary>
    Public MustInherit Class Data
        Public MustOverride Function Compare(ByRef d As Data) As Short
    End Class
    ''' <summary>
    ''' A binary search tree of Data ordered by Compare.
    ''' </summary>
    Public Class Table
        Private Class Node
            Public Item As Data, Left, Right As Node
        End Class
        Private root As Node
        ''' <summary>
        ''' An item equal to one already stored goes to its right, so Find meets the first added.
        ''' </summary>
        Public Sub Add(ByVal d As Data)
            Dim added As New Node With {.Item = d}
            If root Is Nothing Then root = added : Exit Sub
            Dim n As Node = root
            Do
                If d.Compare(n.Item) < 0 Then
                    If n.Left Is Nothing Then n.Left = added : Exit Sub
                    n = n.Left
                Else
                    If n.Right Is Nothing Then n.Right = added : Exit Sub
                    n = n.Right
                End If
            Loop
        End Sub
        ''' <summary>
        ''' With op "=", the only comparison offered, returns the stored item equal to d, or Nothing.
        ''' </summary>
        Public Function Find(ByVal d As Data, ByVal op As String) As Data
            If op <> "=" Then Throw New NotSupportedException(op)
            Dim n As Node = root, c As Short
            While n IsNot Nothing
                c = d.Compare(n.Item)
                If c = 0 Then Return n.Item
                If c < 0 Then n = n.Left Else n = n.Right
            End While
            Return Nothing
        End Function
    End Class
End Namespace
