Option Strict On
Option Explicit On

Partial Public Class FrmTrlPayForeignV1

    '''<summary>
    '''form1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    '''<summary>
    '''TablePass 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TablePass As Global.System.Web.UI.HtmlControls.HtmlTable

    '''<summary>
    '''LBPassDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents LBPassDate As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''TBAcmPassDate 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBAcmPassDate As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''CBAcpUnitPassFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents CBAcpUnitPassFlag As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CBSecrearyFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents CBSecrearyFlag As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''CBAccPassFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents CBAccPassFlag As Global.System.Web.UI.WebControls.CheckBox

    '''<summary>
    '''UCAcpPayNoPrv1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents UCAcpPayNoPrv1 As Global.System.Web.UI.UserControl

    '''<summary>
    '''UCActWordNum1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents UCActWordNum1 As Global.System.Web.UI.UserControl

    '''<summary>
    '''UCActPayMix1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents UCActPayMix1 As Global.System.Web.UI.UserControl

    '''<summary>
    '''UCActPayVisaMix1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents UCActPayVisaMix1 As Global.System.Web.UI.UserControl

    '''<summary>
    '''UCActPayTrl1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents UCActPayTrl1 As Global.System.Web.UI.UserControl

    '''<summary>
    '''UCActPayTrlDtl1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents UCActPayTrlDtl1 As Global.System.Web.UI.UserControl

    '''<summary>
    '''BtnAdd 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnAdd As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnEdit 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnEdit As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnDelete 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnDelete As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnSave 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnSave As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnCancel 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnCancel As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnSearch 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnSearch As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''BtnPrint 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents BtnPrint As Global.System.Web.UI.HtmlControls.HtmlInputButton

    '''<summary>
    '''TBSearchSql 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBSearchSql As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''TBFindSql 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBFindSql As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''TBOrderTxt 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBOrderTxt As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''TBModFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBModFlag As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''TBAbsenceNo 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents TBAbsenceNo As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    '''<summary>
    '''btnChooseTrlData 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents btnChooseTrlData As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''DataGrid1 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DataGrid1 As Global.System.Web.UI.WebControls.DataGrid

    '''<summary>
    '''LBRecordCnt 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents LBRecordCnt As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''DDLSortMonth 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DDLSortMonth As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLSortDep 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DDLSortDep As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''DDLSortPassFlag 控制項。
    '''</summary>
    '''<remarks>
    '''自動產生的欄位。
    '''修改欄位宣告的位置，請將這個控制項的宣告從
    '''設計工具產生的檔案移到程式碼後置檔案。
    '''</remarks>
    Protected WithEvents DDLSortPassFlag As Global.System.Web.UI.WebControls.DropDownList

End Class
