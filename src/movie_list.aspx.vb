' Lists movies with their director names in a DataGrid, filtered by a range of release years and
' sortable by column, and links to the entry page for new movies. make_movie_list loads every
' movie again from MovieOracle on each rebuild, then applies the row filter from Session and the
' sort from ViewState. Because the filter lives in Session, it is applied again when the user
' returns to this page later in the same session, while the sort starts over.
Imports System.Data.SqlClient

Public Class movie_list
    Inherits System.Web.UI.Page

    ' MovieOracleのインスタンスを作成
    Dim movie As New MovieOracle()

#Region " Web フォーム デザイナで生成されたコード "

    'この呼び出しは、Web フォーム デザイナで必要です。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents btn_new As System.Web.UI.WebControls.Button
    Protected WithEvents btn_find As System.Web.UI.WebControls.Button
    Protected WithEvents txt_year_from As System.Web.UI.WebControls.TextBox
    Protected WithEvents txt_year_to As System.Web.UI.WebControls.TextBox
    Protected WithEvents btn_close As System.Web.UI.WebControls.Button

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
    ''' Postbacks do not rebuild the list here; each handler that changes the filter, the sort or
    ''' the page rebuilds it itself.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'リクエストがPageリクエストの場合のみ映画リストを作成
        If Not IsPostBack Then
            make_movie_list()
        End If

    End Sub

    ''' <summary>
    ''' The toggle works as in the director list: clicking 公開年 gives "公開年 ASC", clicking it again
    ''' gives "公開年 DESC", and a different column starts ascending.
    ''' </summary>
    Private Sub make_movie_list(Optional ByVal sort As String = "")
        '映画リストを作成

        Dim dt As DataTable = movie.SelectSql
        ' Filtering and sorting run on the DataView in memory after the full join has been loaded.
        Dim dv As DataView = dt.DefaultView

        'セッション上のフィルター情報でRowFilterを初期化
        dv.RowFilter = Session("RowFilter")

        'ビューステート上のソート情報でSortを初期化
        dv.Sort = ViewState("sort")

        'ソート条件が指定された時
        If sort <> "" Then

            '同じソート条件が指定された時
            If dv.Sort.StartsWith(sort & " ") And dv.Sort.IndexOf("ASC") > 0 Then

                '逆順に設定
                dv.Sort = sort & " DESC"

            Else

                '昇順に設定
                dv.Sort = sort & " ASC"

            End If

        End If

        'ソート情報をビューステートに保存
        ViewState("sort") = dv.Sort

        'データグリッドにバインド
        DataGrid1.DataSource = dv
        ' The grid pages through the filtered view, and the page index set by the caller decides
        ' which slice is shown.
        DataGrid1.DataBind()

    End Sub

    Private Sub btn_find_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_find.Click
        'ユーザー入力で映画リストを作成

        ' A year box that holds no whole number keeps the list and the stored filter as they were.
        If Not IsValid Then Exit Sub

        ' The filter text is built from the two boxes: 1990 and 2000 give " 公開年 >= 1990 and  公開年
        ' <= 2000", only 2000 gives " 公開年 <= 2000", and two empty boxes give "", which clears the
        ' stored filter.
        Dim wk As String = ""

        '下限の年が指定された時
        If txt_year_from.Text <> "" Then

            '検索時のフィルター上のnullチェック
            wk = wk & " 公開年 >= " & txt_year_from.Text

        End If

        '上限の年が指定された時
        If txt_year_to.Text <> "" Then

            '検索時のフィルター上のnullチェック
            If wk <> "" Then wk = wk & " and "
            wk = wk & " 公開年 <= " & txt_year_to.Text

        End If

        'フィルター情報をセッションに保存
        Session.Add("RowFilter", wk)

        ' The new filter can give fewer pages, so the list starts again at its first page.
        DataGrid1.CurrentPageIndex = 0

        '映画リストを作成
        make_movie_list()

    End Sub

    Private Sub DataGrid1_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles DataGrid1.SortCommand
        '任意の列がソートされた時に呼び出される

        'フィールド名を条件に映画リストを作成する
        make_movie_list(e.SortExpression)

    End Sub

    ''' <summary>
    ''' The new page index is set before the rebuild because DataBind renders CurrentPageIndex.
    ''' </summary>
    Private Sub DataGrid1_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles DataGrid1.PageIndexChanged
        'ページ移動時に呼び出される

        'ページインデックスを変更
        DataGrid1.CurrentPageIndex = e.NewPageIndex

        '映画リストを取得
        make_movie_list()

    End Sub

    '新規ボタンが押された時の処理
    Private Sub btn_new_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_new.Click
        '映画入力画面へ遷移
        Response.Redirect("movie_property.aspx")
    End Sub

    Private Sub btn_close_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn_close.Click
        ' Writes a script asking the browser to close the window.
        Response.Write("<script>window.close()</script>")
    End Sub
End Class
