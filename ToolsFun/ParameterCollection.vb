Namespace ToolsFun.DbClass

    ''' <summary>Parameters kept apart from any command; MsDbFun copies them into the command it runs.</summary>
    Public Class ParameterCollection
        Inherits ArrayList
        Implements IDataParameterCollection

        ''' <summary>
        ''' A name not in the list gives index -1, which the base ArrayList indexer rejects with an
        ''' exception, in get and set alike.
        ''' </summary>
        Default Public Overloads Property Item(ByVal ParameterName As String) As Object Implements IDataParameterCollection.Item
            Get
                Return MyBase.Item(IndexOf(ParameterName))
            End Get
            Set(ByVal value As Object)
                MyBase.Item(IndexOf(ParameterName)) = value
            End Set
        End Property

        Public Overloads Function Contains(ByVal ParameterName As String) As Boolean Implements IDataParameterCollection.Contains
            Return IndexOf(ParameterName) >= 0
        End Function

        Public Overloads Function IndexOf(ByVal ParameterName As String) As Integer Implements IDataParameterCollection.IndexOf
            For i As Integer = 0 To Count - 1
                If String.Compare(CType(MyBase.Item(i), IDataParameter).ParameterName, ParameterName, True) = 0 Then Return i
            Next
            Return -1
        End Function

        Public Overloads Sub RemoveAt(ByVal ParameterName As String) Implements IDataParameterCollection.RemoveAt
            ' The Integer argument selects the base positional RemoveAt, so an unknown name passes
            ' -1 and throws.
            RemoveAt(IndexOf(ParameterName))
        End Sub

    End Class

End Namespace
