Imports Xunit

''' <summary>The SQL Server data classes, through the stand-in server in stubs/.</summary>
Public Class SqlServerTests

    <Fact>
    Public Sub MovieSqlServerAddsReadsUpdatesAndDeletesAMovie()
        Dim movie As New MovieSqlServer()
        ' All values go as strings, which the TDS server hands to PostgreSQL untyped, so each is
        ' converted to its column's type.
        movie.InsertSql("S01", "生きる", "D01", "1952", "500000")
        Try
            Dim row As DataRow = movie.SelectSql("S01")
            Assert.Equal({"S01", "生きる", "D01", "1952", "500000", "黒澤明"}, row.ItemArray.Select(Function(v) v.ToString()).ToArray())
            ' The year comes back as an integer, not text, since integer columns are sent as INTN
            ' of four bytes.
            Assert.Equal(1952, row("公開年"))
            ' Without an id, SelectSql returns a table of movies with their directors' names.
            Assert.Contains(movie.SelectSql().Rows.Cast(Of DataRow), Function(r) r("映画ID").ToString() = "S01" AndAlso r("名前").ToString() = "黒澤明")

            movie.UpdateSql("S01", "生きる 改", "D02", "1953", "600000")
            Assert.Equal({"S01", "生きる 改", "D02", "1953", "600000", "小津安二郎"}, movie.SelectSql("S01").ItemArray.Select(Function(v) v.ToString()).ToArray())
            Assert.True(movie.isExist("S01"))
        Finally
            movie.DeleteSql("S01")
        End Try
        ' These checks sit after Finally, so they run only when the earlier steps and the delete
        ' raised no error.
        Assert.False(movie.isExist("S01"))
        Assert.Null(movie.SelectSql("S01"))
    End Sub

    <Fact>
    Public Sub DirectorSqlServerFindsNamesAndTellsWhetherADirectorExists()
        Dim director As New DirectorSqlServer()

        Assert.Equal("黒澤明", director.getDirectorName("D01"))
        ' An unknown id gives the fallback text rather than Nothing or an error.
        Assert.Equal("該当なし", director.getDirectorName("D99"))
        Assert.True(director.isExist("D04"))
        Assert.False(director.isExist("D99"))
    End Sub

End Class
