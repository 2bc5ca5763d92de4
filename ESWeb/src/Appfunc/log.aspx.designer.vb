Namespace Appfunc
Partial Public Class log

    '''<summary>
    '''dbGrid1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents dbGrid1 As System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''lblRecordNum 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents lblRecordNum As System.Web.UI.WebControls.Label

    '''<summary>
    '''btnFirst 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents btnFirst As System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lblFirst 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents lblFirst As System.Web.UI.WebControls.Label

    '''<summary>
    '''btnPre 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents btnPre As System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lblPre 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents lblPre As System.Web.UI.WebControls.Label

    '''<summary>
    '''btnNext 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents btnNext As System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lblNext 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents lblNext As System.Web.UI.WebControls.Label

    '''<summary>
    '''btnLast 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents btnLast As System.Web.UI.WebControls.LinkButton

    '''<summary>
    '''lblLast 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents lblLast As System.Web.UI.WebControls.Label

    '''<summary>
    '''lblCurPage 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents lblCurPage As System.Web.UI.WebControls.Label

    '''<summary>
    '''lblPageNum 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents lblPageNum As System.Web.UI.WebControls.Label

    '''<summary>
    '''txtCurPage 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents txtCurPage As System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btnGo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents btnGo As System.Web.UI.WebControls.Button

    '''<summary>
    '''panelMain 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents panelMain As System.Web.UI.WebControls.Panel

    '''<summary>
    '''txtSortField 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents txtSortField As System.Web.UI.HtmlControls.HtmlInputHidden

End Class
End Namespace
