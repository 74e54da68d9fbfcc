' Stand-in for ADODB (ActiveX Data Objects): the read-only Recordset that Redemption's MAPITable.ExecSQL returns.
Namespace ADODB

    Public Class Recordset
        Private ReadOnly Cols As String(), Rows As List(Of Object())
        Private Pos As Integer

        Public Sub New(columns As String(), data As List(Of Object()))
            Cols = columns
            Rows = data
        End Sub

        ''' <summary>
        ''' Always the row count in this stub, whereas ADO can give -1 when the cursor cannot count
        ''' its records.
        ''' </summary>
        Public ReadOnly Property RecordCount As Integer
            Get
                Return Rows.Count
            End Get
        End Property

        Public Sub MoveLast()
            Pos = Rows.Count - 1
        End Sub

        Public Sub MovePrevious()
            Pos -= 1
        End Sub

        Public ReadOnly Property Fields(name As String) As Field
            Get
                Dim i = Array.FindIndex(Cols, Function(c) c.Equals(name, StringComparison.OrdinalIgnoreCase))
                If i < 0 Then Throw New ArgumentException("No such field: " & name)
                Return New Field(Rows(Pos)(i))
            End Get
        End Property
    End Class

    Public Class Field
        Public ReadOnly Property Value As Object
        Friend Sub New(v As Object)
            Value = v
        End Sub
    End Class

End Namespace
