Imports Xunit

''' <summary>The movie list, movie_list.aspx, over the schema's movies.</summary>
Public Class MovieListTests

    <Fact>
    Public Sub ListsEveryMovieWithItsDirectorAndLinksToItsForm()
        Dim site As New Browser()
        site.Open("movie_list.aspx")

        Assert.Contains(New String() {"M01", "七人の侍", "1954", "2000000", "黒澤明"}, site.Rows())
        Assert.Contains("<a href=""movie_property.aspx?movie_id=M02"">M02</a>", site.Html)
    End Sub

    ''' <summary>
    ''' Both bounds are inclusive and an empty bound leaves that side open. The movies' years are
    ''' 1953, 1954, 1988 and 2001, so 1954 to 2000 keeps M01 (1954) and M03 (1988).
    ''' </summary>
    <Theory>
    <InlineData("1954", "2000", "M01 M03")>
    <InlineData("1988", "", "M03 M04")>
    <InlineData("", "1953", "M02")>
    Public Sub YearFilterKeepsTheMoviesBetweenTheBoundsAcrossRequests(ByVal yearFrom As String, ByVal yearTo As String, ByVal movies As String)
        Dim site As New Browser()
        site.Open("movie_list.aspx")

        site.Post("txt_year_from", yearFrom, "txt_year_to", yearTo, "btn_find", "検索")
        ' Sorting the ids keeps the check independent of the grid's order.
        Assert.Equal(movies, String.Join(" ", site.Column(0).OrderBy(Function(id) id)))

        ' the filter stays in the session
        site.Open("movie_list.aspx")
        Assert.Equal(movies, String.Join(" ", site.Column(0).OrderBy(Function(id) id)))
    End Sub

    <Fact>
    Public Sub YearFilterRefusesTextThatIsNotAYear()
        Dim site As New Browser()
        site.Open("movie_list.aspx")

        ' Text that is not a year shows the message and leaves the list unfiltered. The reopened
        ' page shows that it is not kept in the session either.
        site.Post("txt_year_from", "abc", "btn_find", "検索")
        Assert.Contains("公開年は数字で入力してください", site.Html)
        Assert.Equal("M01 M02 M03 M04", String.Join(" ", site.Column(0).OrderBy(Function(id) id)))

        site.Open("movie_list.aspx")
        Assert.Equal("M01 M02 M03 M04", String.Join(" ", site.Column(0).OrderBy(Function(id) id)))
    End Sub

    <Fact>
    Public Sub ASearchFromALaterPageShowsTheFirstPageOfItsResult()
        Dim movie As New MovieSqlServer()
        For i As Integer = 1 To 7
            ' Seven movies from 1970 join the four, which makes eleven rows, so the later page
            ' holds one.
            movie.InsertSql("L0" & i, "l" & i, "D01", "1970", "1")
        Next
        Try
            Dim site As New Browser()
            site.Open("movie_list.aspx")
            site.Click("DataGrid1$ctl13$ctl01")
            Assert.Equal(1, site.Rows().Count)

            ' Only M01 is from 1954. Had the grid stayed on the later page, this single match
            ' would not show.
            site.Post("txt_year_from", "1954", "txt_year_to", "1954", "btn_find", "検索")
            Assert.Equal({"M01"}, site.Column(0))
        Finally
            ' Each added movie is deleted even after a failed assertion, so other tests still see
            ' only M01 to M04.
            For i As Integer = 1 To 7
                movie.DeleteSql("L0" & i)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub ClickingAColumnHeaderSortsAndASecondClickReverses()
        Dim site As New Browser()
        site.Open("movie_list.aspx")

        ' This header link sorts by the third column, the year that Column(2) reads.
        site.Click("DataGrid1$ctl01$ctl02")
        Assert.Equal({"1953", "1954", "1988", "2001"}, site.Column(2))

        site.Click("DataGrid1$ctl01$ctl02")
        Assert.Equal({"2001", "1988", "1954", "1953"}, site.Column(2))
    End Sub

End Class
