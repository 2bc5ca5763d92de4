' Stand-in for the application server's ESWCom library: the grid style kept in the store
' (table gridstyle, one row), read by connect and written by Save.
Imports System.Data
Imports System.Reflection

Namespace ESWCom

    Partial Public Class DataGridStyle
        Inherits ServerObject
        ''' <summary>True when connect found a stored style.</summary>
        Public ReturnValue As Boolean
        Public Tbcolor, Tfcolor, Tfname, Tfsize, TFheight As String
        Public TFbold, TFitalic, TFoverline, TFunderline, TFstrikeout, TFclrj As Integer
        Public Cbcolor, Cfcolor, Cfname, Cfsize, CFheight As String
        Public CFbold, CFitalic, CFoverline, CFunderline, CFstrikeout, CFclrj, CFwidthFlag, CFstyleFlag As Integer
        Public CFselect, CFover, CFturnOne, CFturnTwo, CFrownum As String

        Private Shared Function Fields() As FieldInfo()
            Return GetType(DataGridStyle).GetFields(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly).Where(Function(f) f.Name <> "ReturnValue").ToArray()
        End Function

        Public Overrides Function connect(ByVal server As String, ByVal db As String, Optional ByVal extra As String = "") As Boolean
            If Not MyBase.connect(server, db) Then Return False
            Dim t As DataTable = Store.Table("gridstyle")
            ReturnValue = t.Rows.Count > 0
            If ReturnValue Then
                For Each f As FieldInfo In Fields()
                    Dim v As String = Txt(t.Rows(0), f.Name)
                    If f.FieldType Is GetType(Integer) Then
                        f.SetValue(Me, CInt(Val(v)))
                    ElseIf v <> "" Then
                        f.SetValue(Me, v)
                    End If
                Next
            End If
            Return True
        End Function

        ''' <summary>Stores every property as the grid style.</summary>
        Public Function Save() As Boolean
            ClearErr()
            SyncLock Store.Lock
                Dim t As DataTable = Store.Table("gridstyle", Fields().Select(Function(f) f.Name).ToArray())
                Dim r As DataRow = CType(IIf(t.Rows.Count > 0, t.Rows(0), Nothing), DataRow)
                If r Is Nothing Then
                    r = t.NewRow()
                    t.Rows.Add(r)
                End If
                For Each f As FieldInfo In Fields()
                    r(f.Name) = Convert.ToString(f.GetValue(Me))
                Next
            End SyncLock
            Return True
        End Function
    End Class

    Public Class DataGridStyleClass
        Inherits DataGridStyle
    End Class
End Namespace
