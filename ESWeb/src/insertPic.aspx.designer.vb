Partial Public Class insertPic

    '''<summary>
    '''RequiredFieldValidator1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents RequiredFieldValidator1 As System.Web.UI.WebControls.RequiredFieldValidator

    '''<summary>
    '''myFile 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告從設計工具移至程式碼後置檔。
    '''</remarks>
    Protected WithEvents myFile As System.Web.UI.HtmlControls.HtmlInputFile

End Class
