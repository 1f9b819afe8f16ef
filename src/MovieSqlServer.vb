' Reads and changes rows of the 映画 table through SQL Server, with both reads also pulling the
' matching 監督.名前 by joining on 監督ID. Every method shares one connection and reuses the same sql,
' cm, da and dt fields, so each call replaces the previous call's command and table. Queries go
' through SqlDataAdapter.Fill, which opens and closes the connection itself. Insert, update and
' delete open the connection explicitly and close it in Finally.
Imports System.Data.SqlClient
Imports System.Configuration

Public Class MovieSqlServer

    ''' <summary>
    ''' Built once per instance from the SqlServerConString app setting and reused by every method.
    ''' </summary>
    Private cn As New SqlConnection(ConfigurationSettings.AppSettings("SqlServerConString"))
    Private cm As SqlCommand
    Private da As SqlDataAdapter
    Private dt As DataTable
    Private sql As String

    Public Function SelectSql() As DataTable

        sql = " select 映画.映画ID, 映画.タイトル, 映画.公開年, 映画.動員数, 監督.名前 "
        sql += " from 映画, 監督 "
        ' The join is written as a WHERE condition, so a movie whose 監督ID matches no 監督 row is
        ' left out.
        sql += " where 映画.監督ID = 監督.監督ID "

        dt = New DataTable
        da = New SqlDataAdapter(sql, cn)
        da.Fill(dt)
        Return dt

    End Function

    Public Function SelectSql(ByVal movie_id As String) As DataRow

        sql = " select 映画.映画ID, 映画.タイトル, 映画.監督ID, 映画.公開年, 映画.動員数, 監督.名前 "
        sql += " from 映画, 監督 "
        sql += " where 映画ID = @movie_id"
        sql += " and 映画.監督ID = 監督.監督ID "

        dt = New DataTable
        da = New SqlDataAdapter(sql, cn)
        ' A Nothing id is sent as an empty string instead of a null parameter.
        da.SelectCommand.Parameters.AddWithValue("@movie_id", If(movie_id, ""))
        da.Fill(dt)
        ' Only the first matching row is returned. Nothing means no movie with that id was joined
        ' to a director.
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        End If
        Return Nothing

    End Function

    Public Sub InsertSql(ByVal movie_id As String, ByVal movie_title As String, ByVal director_id As String, ByVal year As String, ByVal number As String)
        Try
            ' ExecuteNonQuery needs an open connection. Finally closes it even when the command
            ' throws.
            cn.Open()

            sql = " insert into 映画(映画ID, タイトル, 監督ID, 公開年, 動員数) values("
            sql += "@movie_id,"
            sql += "@movie_title,"
            sql += "@director_id,"
            sql += "@year,"
            sql += "@number)"

            cm = New SqlCommand(sql, cn)
            cm.Parameters.AddWithValue("@movie_id", If(movie_id, ""))
            cm.Parameters.AddWithValue("@movie_title", If(movie_title, ""))
            cm.Parameters.AddWithValue("@director_id", If(director_id, ""))
            ' Nothing for year becomes DBNull, so the column is stored as NULL. An empty string is
            ' not Nothing and is sent as "" for the server to convert.
            cm.Parameters.AddWithValue("@year", If(CObj(year), DBNull.Value))
            cm.Parameters.AddWithValue("@number", If(CObj(number), DBNull.Value))
            cm.ExecuteNonQuery()

        Finally
            cn.Close()
        End Try
    End Sub

    Public Sub UpdateSql(ByVal movie_id As String, ByVal movie_title As String, ByVal director_id As String, ByVal year As String, ByVal number As String)
        Try
            cn.Open()

            sql = " update 映画 set "
            sql += " タイトル = @movie_title,"
            sql += " 監督ID = @director_id,"
            sql += " 公開年 = @year,"
            sql += " 動員数 = @number"
            sql += " where 映画ID =  @movie_id"

            cm = New SqlCommand(sql, cn)
            cm.Parameters.AddWithValue("@movie_title", If(movie_title, ""))
            cm.Parameters.AddWithValue("@director_id", If(director_id, ""))
            cm.Parameters.AddWithValue("@year", If(CObj(year), DBNull.Value))
            cm.Parameters.AddWithValue("@number", If(CObj(number), DBNull.Value))
            ' Parameters are matched by name, so adding @movie_id last does not affect the WHERE
            ' clause.
            cm.Parameters.AddWithValue("@movie_id", If(movie_id, ""))
            cm.ExecuteNonQuery()

        Finally
            cn.Close()
        End Try
    End Sub

    Public Sub DeleteSql(ByVal movie_id As String)
        Try
            cn.Open()

            sql = " delete from 映画 "
            sql += " where 映画ID =  @movie_id"

            cm = New SqlCommand(sql, cn)
            cm.Parameters.AddWithValue("@movie_id", If(movie_id, ""))
            cm.ExecuteNonQuery()

        Finally
            cn.Close()
        End Try
    End Sub

    Public Function isExist(ByVal movie_id As String) As Boolean

        ' Unlike SelectSql, this query has no join, so a movie counts as existing even without a
        ' matching director.
        sql = " select 映画ID from 映画 where 映画ID = @movie_id"

        dt = New DataTable
        da = New SqlDataAdapter(sql, cn)
        da.SelectCommand.Parameters.AddWithValue("@movie_id", If(movie_id, ""))
        da.Fill(dt)
        If dt.Rows.Count > 0 Then
            Return True
        End If
        Return False

    End Function

End Class
