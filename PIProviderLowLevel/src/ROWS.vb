''' <summary>
''' One row of a dump file: its address key and its data bytes as text.
''' </summary>
Friend Class ROW
    Public Key As String
    Public DataRow As String
End Class

''' <summary>
''' The rows of a dump file by address key, enumerated in the order they were added.
''' </summary>
Friend Class ROWS
    Implements IEnumerable

    Private ReadOnly _rows As New Collections.Specialized.OrderedDictionary()

    Public Function Contain(ByVal Key As String) As Boolean
        Return _rows.Contains(Key)
    End Function

    Public Function Add(ByVal Key As String) As ROW
        Dim r As New ROW
        r.Key = Key
        _rows.Add(Key, r)
        Return r
    End Function

    Default Public ReadOnly Property Item(ByVal Key As String) As ROW
        Get
            Return CType(_rows(Key), ROW)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _rows.Values.GetEnumerator()
    End Function
End Class
