' Shows the 監督 list in a DataGrid and lets the user search it by name, sort it by column, page
' through it and pick a director. Every rebuild goes through make_director_list, which loads all
' directors again from DirectorOracle and then applies the sort and row filter kept in ViewState,
' so both survive postbacks. On the first load the filter is the director id from the query
' string; the find button replaces it with a name search. Picking a row fills the script field
' with a call to a client-side SetDirector function, with both values escaped by ToScriptString.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Public Class director_list
    Inherits System.Web.UI.Page

    'DirectorOracleのインスタンスを作成
    Dim director As New DirectorOracle()

#Region " Web フォーム デザイナで生成されたコード "

    'この呼び出しは、Web フォーム デザイナで必要です。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents btn_close As System.Web.UI.WebControls.Button
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents btn_find As System.Web.UI.WebControls.Button
    Protected WithEvents txt_director_name As System.Web.UI.WebControls.TextBox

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
    ''' The query-string filter is stored in ViewState rather than applied once, so the sorting and
    ''' paging postbacks, which rebuild the list, keep showing the same rows.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        '初期表示時のみ監督リストを作成
        If IsPostBack = False Then
            'クエリ情報から初期表示時の情報を取得
            Dim director_id As String = Request.QueryString("director_id")

            'RowFilter情報をビューステートに保存
            ViewState("RowFilter") = " 監督ID = '" + director_id + "'"

            '監督情報の取得
            txt_director_name.Text = director.getDirectorName(director_id)

            '監督リストの作成
            make_director_list()

        End If
    End Sub

    ''' <summary>
    ''' An empty sort keeps the stored order, and a column name toggles it: with nothing stored, 名前
    ''' gives "名前  ASC", clicking 名前 again gives "名前 DESC", and a third click returns to ASC. A
    ''' different column always starts ascending.
    ''' </summary>
    Private Sub make_director_list(Optional ByVal sort As String = "")

        '監督リストを作成 
        Dim dt As DataTable = director.SelectSql

        ' DefaultView is used so that sorting and filtering run in memory on the freshly loaded
        ' table.
        Dim dv As DataView = dt.DefaultView

        'ソート情報をビューステート上のソート情報で初期化
        dv.Sort = ViewState("sort")

        'ソート情報が存在する時
        If sort <> "" Then

            '同じソート条件が指定された時
            If dv.Sort.StartsWith(sort & " ") And dv.Sort.IndexOf("ASC") > 0 Then

                '逆順に設定
                dv.Sort = sort & " DESC"

            Else

                '昇順に設定
                dv.Sort = sort & "  ASC"

            End If

        End If

        'ソート情報をビューステートに保存
        ViewState("sort") = dv.Sort

        'RowFilterをバインド
        dv.RowFilter = ViewState("RowFilter")

        'データバインド
        DataGrid1.DataSource = dv
        ' The callers set CurrentPageIndex before calling this method, so the bind shows the page
        ' they chose.
        DataGrid1.DataBind()

    End Sub

    ''' <summary>
    ''' Doubling single quotes keeps the typed name inside the quoted LIKE literal, so O'Hara
    ''' becomes '%O''Hara%'. Brackets around [, ], * and % make them match as themselves, so 5*
    ''' becomes '%5[*]%'. Empty text gives '%%' and lists every director.
    ''' </summary>
    Private Sub btn_find_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_find.Click

        '検索条件をビューステートに設定
        ViewState("RowFilter") = " 名前 like '%" & System.Text.RegularExpressions.Regex.Replace(txt_director_name.Text.Replace("'", "''"), "[\[\]*%]", "[$0]") & "%'"

        ' The new filter can give fewer pages, so the list starts again at its first page.
        DataGrid1.CurrentPageIndex = 0

        '監督リストの作成
        make_director_list()
    End Sub

    Private Sub btn_close_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_close.Click

        ' Writes a script that closes the browser window; it is written into the response ahead of
        ' the page markup.
        Response.Write("<script>window.close()</script>")

    End Sub

    Private Sub DataGrid1_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles DataGrid1.SortCommand
        '任意の列がソートされた時に呼び出される

        'フィールド名を条件に監督リストの作成
        make_director_list(e.SortExpression)

    End Sub

    ''' <summary>
    ''' The new page index is set before the rebuild because DataBind renders whichever page
    ''' CurrentPageIndex names.
    ''' </summary>
    Private Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        'ページ移動時に呼び出される

        'ページインデックスを変更
        DataGrid1.CurrentPageIndex = e.NewPageIndex

        '監督リストの取得
        make_director_list()

    End Sub

    '一覧上のボタンが押された時の処理
    Protected script As String
    ''' <summary>
    ''' Only the Set command fills script; any other command leaves it as it was.
    ''' </summary>
    Private Sub DataGrid1_ItemCommand(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles DataGrid1.ItemCommand

        '選択ボタンを押された時
        If e.CommandName = "Set" Then

            ' Both values are read from named controls in the clicked row, so FindControl returns
            ' Nothing and the cast fails if the grid's template does not contain lnk_director_id
            ' and lbl_director_name.
            Dim director_id As String = CType(e.Item.FindControl("lnk_director_id"), LinkButton).Text
            Dim director_name As String = CType(e.Item.FindControl("lbl_director_name"), Label).Text

            '選んだ監督情報を入力画面に設定
            script = "<script>SetDirector('" & ToScriptString(director_id) & "','" & ToScriptString(director_name) & "')</script>"

        End If

    End Sub

    'JavaScript の文字列リテラル用に文字をエスケープ
    Private Function ToScriptString(ByVal value As String) As String
        Dim sb As New System.Text.StringBuilder()
        ' Nothing gives an empty literal.
        If value Is Nothing Then
            Return ""
        End If
        Dim c As Char
        For Each c In value
            If Char.IsLetterOrDigit(c) OrElse c = " "c Then
                sb.Append(c)
            Else
                sb.Append("\u")
                sb.Append(Convert.ToInt32(c).ToString("x4"))
            End If
        Next
        Return sb.ToString()
    End Function

End Class
