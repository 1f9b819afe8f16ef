' Looks up directors in the 監督 table through two classes of the same shape, one for Oracle and one
' for SQL Server, each taking its connection string from its own app setting. Both classes offer a
' full list, a name lookup and an existence check. They differ in their provider types and
' placeholder style, :name for Oracle and @name for SQL Server. In each class the list and the
' existence check let the data adapter open and close the connection, while the name lookup opens
' it itself and closes it in a Finally block. Option Strict On makes this file reject implicit
' narrowing conversions.
Option Strict On
Option Explicit On

Imports System.Data.SqlClient
Imports Oracle.DataAccess.Client

Public Class DirectorOracle

    ''' <summary>
    ''' The Oracle connection string is read from OracleConString once per instance.
    ''' </summary>
    Private cn As New OracleConnection(System.Configuration.ConfigurationSettings.AppSettings("OracleConString"))
    Private da As OracleDataAdapter
    Private cm As OracleCommand
    Private dt As DataTable
    Private sql As String

    '...............................................................................
    ' 機能：監督リストを取得します。 
    '...............................................................................
    Public Function SelectSql() As DataTable
        '監督リストを作成
        sql = " select 監督ID, 名前 "
        sql = sql & " from 監督 "

        dt = New DataTable
        da = New OracleDataAdapter(sql, cn)
        ' The query has no order by, so rows come back in whatever order the database gives; the
        ' director list page sorts them afterwards through a DataView.
        da.Fill(dt)

        Return dt
    End Function

    '...............................................................................
    ' 機能：指定されたIDの監督を検索し， 
    '       該当データがあればその名前を，なければ該当なしを返します。
    '...............................................................................
    Public Function getDirectorName(ByVal director_id As String) As String
        '引数が空の場合は何もしない
        If director_id = "" Then
            ' An empty or Nothing id returns an empty string without touching the database, while
            ' an unknown id runs the query and returns 該当なし.
            Return ""
        End If

        ' Open is inside the Try so that the Finally Close runs even when opening the connection
        ' or running the query fails.
        Try
            'データベースに接続
            cn.Open()

            '監督の検索
            sql = " select 名前 "
            sql = sql & " from 監督 "
            sql = sql & " where 監督ID = :director_id"
            cm = New OracleCommand(sql, cn)
            cm.Parameters.Add(New OracleParameter("director_id", director_id & ""))

            ' ExecuteScalar gives Nothing when no row matches and DBNull for a NULL name. Convert.ToString
            ' turns both into "", so a missing director and an empty name both return "該当なし".
            Dim director_name As String = Convert.ToString(cm.ExecuteScalar)
            If director_name <> "" Then
                Return director_name
            Else
                Return "該当なし"
            End If

        Finally
            cn.Close()
        End Try

    End Function

    '...............................................................................
    ' 機能：指定されたIDの監督が存在するかをチェックします
    '       存在すればTrue，しなければFalseが返ります
    '...............................................................................
    Public Function isExist(ByVal director_id As String) As Boolean
        'sql の設定
        sql = " select 監督ID from 監督 where 監督ID = :director_id"

        '　監督表から監督データを検索する
        dt = New DataTable
        da = New OracleDataAdapter(sql, cn)
        da.SelectCommand.Parameters.Add(New OracleParameter("director_id", director_id & ""))
        ' Fill opens and closes cn itself, so this check needs no explicit Open or Close.
        da.Fill(dt)

        '戻り値の設定
        If dt.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

End Class

Public Class DirectorSqlServer

    ''' <summary>
    ''' This class reads SqlServerConString instead of OracleConString; otherwise its fields play
    ''' the same roles as in DirectorOracle.
    ''' </summary>
    Private cn As New SqlConnection(System.Configuration.ConfigurationSettings.AppSettings("SqlServerConString"))
    Private da As SqlDataAdapter
    Private cm As SqlCommand
    Private dt As DataTable
    Private sql As String

    '...............................................................................
    ' 機能：監督リストを取得します。 
    '...............................................................................
    Public Function SelectSql() As DataTable
        '監督リストを作成
        sql = " select 監督ID, 名前 "
        sql = sql & " from 監督 "

        dt = New DataTable
        da = New SqlDataAdapter(sql, cn)
        da.Fill(dt)

        Return dt
    End Function

    '...............................................................................
    ' 機能：指定されたIDの監督を検索し， 
    '       該当データがあればその名前を，なければ該当なしを返します。
    '...............................................................................
    Public Function getDirectorName(ByVal director_id As String) As String
        '引数が空の場合は何もしない
        If director_id = "" Then
            Return ""
        End If

        Try
            'データベースに接続
            cn.Open()

            '監督の検索
            sql = " select 名前 "
            sql = sql & " from 監督 "
            ' SqlClient matches parameters by name, so the parameter added below must carry the
            ' same @director_id name as this placeholder.
            sql = sql & " where 監督ID = @director_id"
            cm = New SqlCommand(sql, cn)
            cm.Parameters.Add(New SqlParameter("@director_id", director_id & ""))

            Dim director_name As String = Convert.ToString(cm.ExecuteScalar)
            If director_name <> "" Then
                Return director_name
            Else
                Return "該当なし"
            End If

        Finally
            cn.Close()
        End Try

    End Function

    '...............................................................................
    ' 機能：指定されたIDのディレクターが存在するかをチェックします
    '       存在すればTrue，しなければFalseが返ります
    '...............................................................................
    Public Function isExist(ByVal director_id As String) As Boolean
        'sql の設定
        sql = " select 監督ID from 監督 where 監督ID = @director_id"

        '　監督表から監督データを検索する
        dt = New DataTable
        da = New SqlDataAdapter(sql, cn)
        ' As in the Oracle class, True means Fill loaded at least one row for the id.
        da.SelectCommand.Parameters.Add(New SqlParameter("@director_id", director_id & ""))
        da.Fill(dt)

        '戻り値の設定
        If dt.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

End Class
