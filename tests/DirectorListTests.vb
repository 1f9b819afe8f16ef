Imports Xunit

''' <summary>The director picker, director_list.aspx.</summary>
Public Class DirectorListTests

    <Fact>
    Public Sub OpensOnTheGivenDirectorWithItsNameInTheSearchBox()
        Dim site As New Browser()
        ' Opening with director_id narrows the grid to that director and fills the search box with
        ' its name.
        site.Open("director_list.aspx?director_id=D02")

        Assert.Equal({New String() {"D02", "小津安二郎"}}, site.Rows())
        Assert.Equal("小津安二郎", site.Field("txt_director_name"))
    End Sub

    <Fact>
    Public Sub SearchesByPartOfAName()
        Dim site As New Browser()
        site.Open("director_list.aspx?director_id=D02")

        ' Post resends the page's text fields, so this partial text replaces the prefilled name;
        ' the button's name and caption start the search.
        site.Post("txt_director_name", "宮", "btn_find", "検索")
        Assert.Equal({"D03"}, site.Column(0))

        ' An apostrophe in the search text must still match D04.
        site.Post("txt_director_name", "O'Con", "btn_find", "検索")
        Assert.Equal({"D04"}, site.Column(0))
    End Sub

    <Fact>
    Public Sub ClickingAColumnHeaderSortsAndASecondClickReverses()
        Dim site As New Browser()
        site.Open("director_list.aspx")
        site.Post("txt_director_name", "", "btn_find", "検索")

        ' This target is the link in the header row over the first column, the id column that
        ' Column(0) reads.
        site.Click("DataGrid1$ctl01$ctl00")
        Assert.Equal({"D01", "D02", "D03", "D04"}, site.Column(0))

        site.Click("DataGrid1$ctl01$ctl00")
        Assert.Equal({"D04", "D03", "D02", "D01"}, site.Column(0))
    End Sub

    <Fact>
    Public Sub ASearchFromALaterPageShowsTheFirstPageOfItsResult()
        ' no page adds directors, so the second page's directors go in through the SQL Server setting
        Using cn As New SqlClient.SqlConnection(Configuration.ConfigurationSettings.AppSettings("SqlServerConString"))
            cn.Open()
            For i As Integer = 1 To 7
                Dim insert As New SqlClient.SqlCommand("insert into 監督 values (@id, @name)", cn)
                insert.Parameters.AddWithValue("@id", "L0" & i)
                insert.Parameters.AddWithValue("@name", "l" & i)
                insert.ExecuteNonQuery()
            Next
            Try
                Dim site As New Browser()
                site.Open("director_list.aspx")
                site.Post("txt_director_name", "", "btn_find", "検索")
                ' Four directors plus these seven make eleven rows, and one row on the later page
                ' means ten rows to a page.
                site.Click("DataGrid1$ctl13$ctl01")
                Assert.Equal(1, site.Rows().Count)

                ' With one match, staying on the later page would show no rows, so finding D03
                ' shows the search went back to the first page.
                site.Post("txt_director_name", "宮", "btn_find", "検索")
                Assert.Equal({"D03"}, site.Column(0))
            Finally
                ' This runs even after a failed assertion, so later tests see only the original
                ' directors in the shared database.
                Call New SqlClient.SqlCommand("delete from 監督 where 監督ID like 'L0%'", cn).ExecuteNonQuery()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub SetHandsTheRowsDirectorBackToTheForm()
        Dim site As New Browser()
        site.Open("director_list.aspx?director_id=D04")

        site.Click("DataGrid1$ctl02$lnk_director_id")
        Assert.Contains("<script>SetDirector('D04','Pat O\u0027Connor')</script>", site.Html)
    End Sub

End Class
