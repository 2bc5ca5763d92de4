' Stand-in for the application server's ESWCom library: the grid style kept in the store
' (table gridstyle: the style in use, and the default one with id 2), read by connect and written
' by Save.
Imports System.Data
Imports System.Reflection

Namespace ESWCom

    Partial Public Class DataGridStyle
        Inherits ServerObject
        ''' <summary>True when connect found a stored style.</summary>
        Public ReturnValue As Boolean
        ''' <summary>What Save does: 2 restores the default style; any other value stores this one.</summary>
        Public Id As Integer
        Public Tbcolor, Tfcolor, Tfname, Tfsize, TFheight As String
        Public TFbold, TFitalic, TFoverline, TFunderline, TFstrikeout, TFclrj As Integer
        Public Cbcolor, Cfcolor, Cfname, Cfsize, CFheight As String
        Public CFbold, CFitalic, CFoverline, CFunderline, CFstrikeout, CFclrj, CFwidthFlag, CFstyleFlag As Integer
        Public CFselect, CFover, CFturnOne, CFturnTwo, CFrownum As String

        Private Shared Function Fields() As FieldInfo()
            Return GetType(DataGridStyle).GetFields(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly).Where(Function(f) f.Name <> "ReturnValue" AndAlso f.Name <> "Id").ToArray()
        End Function

        Public Overrides Function connect(ByVal server As String, ByVal db As String, Optional ByVal extra As String = "") As Boolean
            If Not MyBase.connect(server, db) Then Return False
            Dim r As DataRow = Current()
            ReturnValue = r IsNot Nothing
            ' A style the caller has already given (to save it) is kept.
            Dim blank As New DataGridStyle
            If ReturnValue AndAlso Fields().All(Function(f) Equals(f.GetValue(Me), f.GetValue(blank))) Then
                For Each f As FieldInfo In Fields()
                    Dim v As String = Txt(r, f.Name)
                    If f.FieldType Is GetType(Integer) Then
                        f.SetValue(Me, CInt(Val(v)))
                    ElseIf v <> "" Then
                        f.SetValue(Me, v)
                    End If
                Next
            End If
            Return True
        End Function

        ''' <summary>The style in use: the row that is not the default.</summary>
        Private Shared Function Current() As DataRow
            Return Store.Table("gridstyle", "id").Select().FirstOrDefault(Function(r) Txt(r, "id") <> "2")
        End Function

        ''' <summary>Stores every property as the grid style, or with Id 2 puts the default style back.</summary>
        Public Function Save() As Boolean
            ClearErr()
            SyncLock Store.Lock
                Dim t As DataTable = Store.Table("gridstyle", Fields().Select(Function(f) f.Name).ToArray())
                Dim r As DataRow = Current()
                If r Is Nothing Then
                    r = t.NewRow()
                    t.Rows.Add(r)
                End If
                If Id = 2 Then
                    Dim d As DataRow = FindOne("gridstyle", "id", "2")
                    If d Is Nothing Then Return Fail(-70, "There is no default style.")
                    For Each f As FieldInfo In Fields()
                        r(f.Name) = d(f.Name)
                    Next
                Else
                    For Each f As FieldInfo In Fields()
                        r(f.Name) = Convert.ToString(f.GetValue(Me))
                    Next
                End If
            End SyncLock
            Return True
        End Function
    End Class

    Public Class DataGridStyleClass
        Inherits DataGridStyle
    End Class
End Namespace
