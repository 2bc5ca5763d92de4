' Stand-in for the ADO library's Recordset (ADODB), written from the project's own calls: a
' forward cursor over a System.Data.DataTable that the stand-in server fills.
Imports System.Data

Namespace ADODB

    Public Enum DataTypeEnum
        adDate = 7
        adDBDate = 133
        adDBTime = 134
        adDBTimeStamp = 135
        adVarWChar = 202
    End Enum

    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
    End Enum

    ''' <summary>One column of the current row.</summary>
    Public Class Field
        Private ReadOnly mRs As Recordset
        Private ReadOnly mCol As DataColumn

        Friend Sub New(ByVal rs As Recordset, ByVal col As DataColumn)
            mRs = rs
            mCol = col
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return mCol.ColumnName
            End Get
        End Property

        ''' <summary>adDBTimeStamp for a date column, adVarWChar for any other.</summary>
        Public ReadOnly Property Type As DataTypeEnum
            Get
                Return CType(IIf(mCol.DataType Is GetType(Date), DataTypeEnum.adDBTimeStamp, DataTypeEnum.adVarWChar), DataTypeEnum)
            End Get
        End Property

        Public ReadOnly Property Value As Object
            Get
                Return mRs.Table.Rows(mRs.Position)(mCol)
            End Get
        End Property
    End Class

    Public Class Fields
        Private ReadOnly mRs As Recordset

        Friend Sub New(ByVal rs As Recordset)
            mRs = rs
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mRs.Table.Columns.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Field
            Get
                Return New Field(mRs, mRs.Table.Columns(index))
            End Get
        End Property
    End Class

    ''' <summary>A recordset: New gives a closed one; the server's calls give one open over a table.</summary>
    Public Class Recordset
        Friend Table As New DataTable
        Friend Position As Integer
        Public State As Integer = ObjectStateEnum.adStateClosed

        Friend Sub New(ByVal t As DataTable)
            Table = t
            State = ObjectStateEnum.adStateOpen
        End Sub

        Public Sub New()
        End Sub

        Public ReadOnly Property Fields As Fields
            Get
                Return New Fields(Me)
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return Position >= Table.Rows.Count
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean
            Get
                Return Table.Rows.Count = 0
            End Get
        End Property

        Public Sub MoveNext()
            Position += 1
        End Sub

        Public Sub Close()
            State = ObjectStateEnum.adStateClosed
        End Sub
    End Class
End Namespace
