' Reads and changes rows of the 映画 table over one Oracle connection whose string comes from the
' OracleConString app setting. The select methods hand their SQL to an OracleDataAdapter, whose
' Fill opens and closes the connection by itself. The insert, update and delete methods open it
' explicitly and close it in a Finally block, so the connection is left closed between calls.
' Every method overwrites the same sql, cm, da and dt fields, so a result kept in dt lasts only
' until the next call on the instance.
Imports System.Data.SqlClient
Imports Oracle.DataAccess.Client

Public Class MovieOracle

    ''' <summary>
    ''' The connection string is read once, when the instance is created, and every method here
    ''' works through this one connection.
    ''' </summary>
    Private cn As New OracleConnection(System.Configuration.ConfigurationSettings.AppSettings("OracleConString"))
    Private cm As OracleCommand
    Private da As OracleDataAdapter
    Private dt As DataTable
    Private sql As String

    '...............................................................................
    ' 機能：映画データを取得します。 
    '...............................................................................
    Public Function SelectSql() As DataTable
        'sql の設定
        sql = " select 映画.映画ID, 映画.タイトル, 映画.公開年, 映画.動員数, 監督.名前 "
        sql = sql & " from 映画, 監督 "
        sql = sql & " where 映画.監督ID = 監督.監督ID "

        '　映画表から映画データを検索する
        dt = New DataTable
        ' The inner join on 監督ID means a movie whose director id matches no 監督 row is left out of
        ' the list.
        da = New OracleDataAdapter(sql, cn)
        ' Fill opens cn when it is closed and closes it again afterwards, so this method needs no
        ' Open or Close of its own.
        da.Fill(dt)

        Return dt

    End Function

    '...............................................................................
    ' 機能：映画データを1件取得します。 
    '...............................................................................
    Public Function SelectSql(ByVal movie_id As String) As DataRow
        'sql の設定
        sql = " select 映画.映画ID, 映画.タイトル, 映画.監督ID, 映画.公開年, 映画.動員数, 監督.名前 "
        sql = sql & " from 映画, 監督 "
        sql = sql & " where 映画ID = :movie_id"
        sql = sql & " and 映画.監督ID = 監督.監督ID "

        '　映画表から映画データを検索する
        dt = New DataTable
        da = New OracleDataAdapter(sql, cn)
        ' Appending "" turns a Nothing argument into an empty string, so the parameter is given a
        ' string value rather than Nothing.
        da.SelectCommand.Parameters.Add(New OracleParameter("movie_id", movie_id & ""))
        da.Fill(dt)

        ' dr stays Nothing when no movie row matches, so the caller receives Nothing for an
        ' unknown id; when rows are found, only the first is returned.
        Dim dr As DataRow
        If dt.Rows.Count > 0 Then
            dr = dt.Rows(0)
        End If

        Return dr

    End Function

    '...............................................................................
    ' 機能：映画データを1件追加します 
    '       引数： movie_id     映画ID
    '       　　　movie_title  タイトル
    '       　　　director_id  監督ID
    '       　　　year         公開年
    '       　　　number       動員数
    '...............................................................................
    Public Sub InsertSql(ByVal movie_id As String, ByVal movie_title As String, _
                        ByVal director_id As String, ByVal year As String, ByVal number As String)
        ' Open sits inside the Try so that the Finally Close runs whether opening the connection
        ' or running the command fails.
        Try
            'データベースに接続
            cn.Open()

            'sql の設定
            sql = " insert into 映画(映画ID, タイトル, 監督ID, 公開年, 動員数) values("
            sql = sql & ":movie_id,"
            sql = sql & ":movie_title,"
            sql = sql & ":director_id,"
            sql = sql & ":movie_year,"
            sql = sql & ":movie_number)"

            ' ODP.NET binds parameters by position unless BindByName is set, so the order of the
            ' Add calls below must match the order of the placeholders in sql.
            cm = New OracleCommand(sql, cn)
            cm.Parameters.Add(New OracleParameter("movie_id", movie_id & ""))
            cm.Parameters.Add(New OracleParameter("movie_title", movie_title & ""))
            cm.Parameters.Add(New OracleParameter("director_id", director_id & ""))
            cm.Parameters.Add(New OracleParameter("movie_year", year & ""))
            cm.Parameters.Add(New OracleParameter("movie_number", number & ""))
            cm.ExecuteNonQuery()

        Finally
            cn.Close()
        End Try
    End Sub

    '...............................................................................
    ' 機能：映画データを１件更新します 
    '　　　引数： movie_id     　　映画ID（主キー）
    '       　　　movie_title  　・タイトル
    '       　　　director_id 　　・監督ID
    '       　　　year　　　　　　・公開年
    '       　　　number　　　　　・動員数
    '...............................................................................
    Public Sub UpdateSql(ByVal movie_id As String, ByVal movie_title As String, _
                        ByVal director_id As String, ByVal year As String, ByVal number As String)

        Try
            'データベースに接続
            cn.Open()

            'sql の設定
            sql = " update 映画 set "
            sql = sql & " タイトル = :movie_title,"
            sql = sql & " 監督ID = :director_id,"
            sql = sql & " 公開年 = :movie_year,"
            sql = sql & " 動員数 = :movie_number"
            sql = sql & " where 映画ID =  :movie_id"

            '　映画表に更新する
            cm = New OracleCommand(sql, cn)
            ' These are added in placeholder order, with the id last because the where clause
            ' follows the set list.
            cm.Parameters.Add(New OracleParameter("movie_title", movie_title & ""))
            cm.Parameters.Add(New OracleParameter("director_id", director_id & ""))
            cm.Parameters.Add(New OracleParameter("movie_year", year & ""))
            cm.Parameters.Add(New OracleParameter("movie_number", number & ""))
            cm.Parameters.Add(New OracleParameter("movie_id", movie_id & ""))
            cm.ExecuteNonQuery()

        Finally
            cn.Close()
        End Try

    End Sub

    '...............................................................................
    ' 機能：映画データを１件削除します 
    '　　　引数：movie_id　　映画ID（主キー）
    '...............................................................................
    Public Sub DeleteSql(ByVal movie_id As String)

        Try
            'データベースに接続
            cn.Open()

            'sql の設定
            sql = " delete from 映画 "
            sql = sql & " where 映画ID =  :movie_id"

            '　映画表から削除する
            cm = New OracleCommand(sql, cn)
            ' An id that matches no row deletes nothing and raises no error.
            cm.Parameters.Add(New OracleParameter("movie_id", movie_id & ""))
            cm.ExecuteNonQuery()

        Finally
            cn.Close()
        End Try

    End Sub

    '...............................................................................
    ' 機能：映画IDが存在するかをチェックします。 
    ' 　　　引数： movie_id  映画ID
    ' 　　　戻値： 存在する： TRUE
    ' 　　　　 　 存在しない：FALSE
    '...............................................................................
    Public Function isExist(ByVal movie_id As String) As Boolean

        'sql の設定
        sql = " select 映画ID from 映画 where 映画ID = :movie_id"

        '　映画表から映画データを検索する
        dt = New DataTable
        ' Existence is judged by whether Fill loaded any row at all, not by a count query.
        da = New OracleDataAdapter(sql, cn)
        da.SelectCommand.Parameters.Add(New OracleParameter("movie_id", movie_id & ""))
        da.Fill(dt)

        '戻り値の設定
        If dt.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If

    End Function


End Class
