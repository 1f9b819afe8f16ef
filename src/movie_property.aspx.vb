' Edits a single movie. With a movie_id in the query string it loads that row for update or
' delete; without one it takes a new movie for insert. Whether txt_movie_id is visible acts as the
' mode flag, read by the update button and the duplicate-id check, and it carries over postbacks
' with the control's state. Two server validators check that a new id is unused and that the
' director id exists, and IsValid is False when either fails. After a write the page redirects, to
' a blank entry page after an insert and to the movie list otherwise.
Imports System.Data.SqlClient

Public Class movie_property
    Inherits System.Web.UI.Page

    ' MovieOracleのインスタンスを作成
    Dim movie As New MovieOracle()

    ' DirectorOracleのインスタンスを作成
    Dim director As New DirectorOracle()

    '映画ID
    Dim movie_id As String

    Protected script As String

#Region " Web フォーム デザイナで生成されたコード "

    'この呼び出しは、Web フォーム デザイナで必要です。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents btn_cancel As System.Web.UI.WebControls.Button
    Protected WithEvents btn_delete As System.Web.UI.WebControls.Button
    Protected WithEvents btn_update As System.Web.UI.WebControls.Button
    Protected WithEvents txt_number As System.Web.UI.WebControls.TextBox
    Protected WithEvents txt_year As System.Web.UI.WebControls.TextBox
    Protected WithEvents lbl_director_name As System.Web.UI.WebControls.Label
    Protected WithEvents txt_director_id As System.Web.UI.WebControls.TextBox
    Protected WithEvents txt_movie_title As System.Web.UI.WebControls.TextBox
    Protected WithEvents lbl_movie_id As System.Web.UI.WebControls.Label
    Protected WithEvents txt_movie_id As System.Web.UI.WebControls.TextBox
    Protected WithEvents cv_movie_id As System.Web.UI.WebControls.CustomValidator
    Protected WithEvents cv_director_id As System.Web.UI.WebControls.CustomValidator

    'メモ: 以下のプレースホルダ宣言は Web フォーム デザイナで必要です。
    '削除および移動しないでください。
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: この呼び出しは、Web フォーム デザイナで必要です。
        '変更しないでください。
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' movie_id is read on every request, not only the first, because each postback creates a new
    ''' page object and btn_delete_Click relies on it.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        '映画IDを取得
        movie_id = Request.QueryString("movie_id")

        'ポストバック時は何もしない
        If Not IsPostBack Then

            '初期表示時
            If movie_id <> "" Then
                '映画情報の取得
                Dim dr As DataRow = movie.SelectSql(movie_id)

                '更新時のみ
                '入力項目にリストの値をセット
                txt_movie_id.Visible = False
                ' In edit mode the id is also copied into the hidden box, because UpdateSql later
                ' takes it from txt_movie_id. Each value goes through ToString, so a NULL column
                ' shows as an empty box.
                txt_movie_id.Text = dr("映画ID").ToString
                lbl_movie_id.Text = dr("映画ID").ToString
                txt_movie_title.Text = dr("タイトル").ToString
                txt_director_id.Text = dr("監督ID").ToString
                lbl_director_name.Text = dr("名前").ToString
                txt_year.Text = dr("公開年").ToString
                txt_number.Text = dr("動員数").ToString

            Else
                lbl_movie_id.Visible = True
                ' A new movie has no stored row yet, so delete is turned off.
                btn_delete.Enabled = False
            End If

            'Enterキーの無効化とFocus移動
            '各項目にkeyDown(フィールド名)関数を登録
            txt_movie_id.Attributes.Add("onkeydown", "return keyDown(this.id)")
            ' Each box and button passes its own id to the client-side keyDown function, and
            ' returning that function's result lets it cancel the key press. These attributes are
            ' kept in view state, so adding them on the first load is enough.
            txt_movie_title.Attributes.Add("onkeydown", "return keyDown(this.id)")
            txt_director_id.Attributes.Add("onkeydown", "return keyDown(this.id)")
            txt_year.Attributes.Add("onkeydown", "return keyDown(this.id)")
            txt_number.Attributes.Add("onkeydown", "return keyDown(this.id)")
            btn_update.Attributes.Add("onkeydown", "return keyDown(this.id)")
            btn_delete.Attributes.Add("onkeydown", "return keyDown(this.id)")
            btn_cancel.Attributes.Add("onkeydown", "return keyDown(this.id)")

        End If

    End Sub

    ''' <summary>
    ''' Raised on a postback in which the id box's text has changed, before that postback's button
    ''' click. An empty id clears the label, and an unknown id shows 該当なし.
    ''' </summary>
    Private Sub txt_director_id_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txt_director_id.TextChanged
        '監督IDが変更された時に呼び出される

        '監督入力IDから監督名を取得
        lbl_director_name.Text = director.getDirectorName(txt_director_id.Text)

    End Sub

    ''' <summary>
    ''' IsValid includes the outcome of both ServerValidate handlers below, so nothing is written
    ''' when a new id is already taken or the director id matches no row.
    ''' </summary>
    Private Sub btn_update_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_update.Click
        '更新ボタンが押された時の処理
        If IsValid Then
            '新規の場合は追加，それ以外は更新
            If txt_movie_id.Visible Then
                movie.InsertSql(txt_movie_id.Text, txt_movie_title.Text, txt_director_id.Text, txt_year.Text, txt_number.Text)
                ' After an insert the page reloads empty, ready for the next new movie; after an
                ' update the list is shown again.
                Response.Redirect("movie_property.aspx")
            Else
                movie.UpdateSql(txt_movie_id.Text, txt_movie_title.Text, txt_director_id.Text, txt_year.Text, txt_number.Text)
                Response.Redirect("movie_list.aspx")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Deletes by the query-string id, which in edit mode is the id that was loaded into the form.
    ''' </summary>
    Private Sub btn_delete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_delete.Click
        '削除ボタンが押された時の処理

        movie.DeleteSql(movie_id)
        Response.Redirect("movie_list.aspx")

    End Sub

    Private Sub btn_cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_cancel.Click
        Response.Redirect("movie_list.aspx")
    End Sub

    Private Sub cv_movie_id_ServerValidate(ByVal source As System.Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles cv_movie_id.ServerValidate
        '映画IDがすでに存在するかをチェック

        '新規の場合
        If txt_movie_id.Visible Then

            'movie_idの存在チェック
            If movie.isExist(txt_movie_id.Text) Then
                ' Only new entries are checked, because in edit mode the movie's own id is already
                ' in the table.
                args.IsValid = False
            End If

        End If

    End Sub

    Private Sub cv_director_id_ServerValidate(ByVal source As System.Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles cv_director_id.ServerValidate
        '指定された監督が存在するかをチェック


        'director_idの存在チェック
        If Not director.isExist(txt_director_id.Text) Then
            ' This runs in both modes, so an update also fails validation when the director id
            ' matches no 監督 row.
            args.IsValid = False
        End If

    End Sub

End Class
