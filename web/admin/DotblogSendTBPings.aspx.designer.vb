Partial Public Class DotblogSendTBPings

    '''<summary>
    '''lblTB コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をコード ビハインド ファイルから
    '''デザイナ ファイルに移動します。
    '''</remarks>
    Protected WithEvents lblTB As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''btnPing コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をコード ビハインド ファイルから
    '''デザイナ ファイルに移動します。
    '''</remarks>
    Protected WithEvents btnPing As Global.System.Web.UI.WebControls.Button

    '''<summary>
    '''lblErr コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をコード ビハインド ファイルから
    '''デザイナ ファイルに移動します。
    '''</remarks>
    Protected WithEvents lblErr As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''txtTB1 コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をコード ビハインド ファイルから
    '''デザイナ ファイルに移動します。
    '''</remarks>
    Protected WithEvents txtTB1 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtTB2 コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をコード ビハインド ファイルから
    '''デザイナ ファイルに移動します。
    '''</remarks>
    Protected WithEvents txtTB2 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtTB3 コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をコード ビハインド ファイルから
    '''デザイナ ファイルに移動します。
    '''</remarks>
    Protected WithEvents txtTB3 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtTB4 コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をコード ビハインド ファイルから
    '''デザイナ ファイルに移動します。
    '''</remarks>
    Protected WithEvents txtTB4 As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtTitle コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をコード ビハインド ファイルから
    '''デザイナ ファイルに移動します。
    '''</remarks>
    Protected WithEvents txtTitle As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtPost コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をコード ビハインド ファイルから
    '''デザイナ ファイルに移動します。
    '''</remarks>
    Protected WithEvents txtPost As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''txtExc コントロール。
    '''</summary>
    '''<remarks>
    '''自動生成されたフィールド。
    '''変更するには、フィールドの宣言をコード ビハインド ファイルから
    '''デザイナ ファイルに移動します。
    '''</remarks>
    Protected WithEvents txtExc As Global.System.Web.UI.WebControls.TextBox
End Class
