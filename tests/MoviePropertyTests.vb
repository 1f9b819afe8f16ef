Imports Xunit

''' <summary>The movie form, movie_property.aspx. Its movies have no year, so the list's year filters leave them out.</summary>
Public Class MoviePropertyTests

    Private Sub AddMovie(ByVal site As Browser, ByVal id As String, ByVal title As String, ByVal director As String)
        site.Open("movie_property.aspx")
        ' Only id, title and director are set, so the form's other text fields post empty, and the
        ' button's name and caption pick the update.
        site.Post("txt_movie_id", id, "txt_movie_title", title, "txt_director_id", director, "btn_update", "更新")
    End Sub

    Private Sub DeleteMovie(ByVal site As Browser, ByVal id As String)
        site.Open("movie_property.aspx?movie_id=" & id)
        site.Post("btn_delete", "削除")
    End Sub

    <Fact>
    Public Sub AddingAMovieStoresItAndGivesAnEmptyFormBack()
        Dim site As New Browser()
        AddMovie(site, "T01", "用心棒", "D01")
        ' Cleanup in Finally keeps the shared database at M01 to M04, which the list tests expect
        ' exactly.
        Try
            Assert.Equal({"", "", ""}, {site.Field("txt_movie_id"), site.Field("txt_movie_title"), site.Field("txt_director_id")})
            site.Open("movie_list.aspx")
            ' The year and number columns show as empty cells, since the form posted them empty.
            Assert.Contains(New String() {"T01", "用心棒", "", "", "黒澤明"}, site.Rows())
        Finally
            DeleteMovie(site, "T01")
        End Try
    End Sub

    <Fact>
    Public Sub AddingIsRefusedForAnExistingMovieAnUnknownDirectorOrAYearThatIsNotANumber()
        Dim site As New Browser()
        ' M01 exists and D01 is known, so only the duplicate-id message may appear.
        AddMovie(site, "M01", "別の映画", "D01")
        Assert.Contains("この映画IDはすでに存在します", site.Html)
        Assert.DoesNotContain("この監督は存在しません", site.Html)

        ' T02 is new but D99 is unknown, so only the unknown-director message may appear.
        AddMovie(site, "T02", "別の映画", "D99")
        Assert.Contains("この監督は存在しません", site.Html)
        Assert.DoesNotContain("この映画IDはすでに存在します", site.Html)

        site.Open("movie_property.aspx")
        ' Every field is valid except the year, which is not a number.
        site.Post("txt_movie_id", "T02", "txt_movie_title", "別の映画", "txt_director_id", "D01", "txt_year", "昭和", "btn_update", "更新")
        Assert.Contains("数字で入力してください", site.Html)
        site.Open("movie_list.aspx")
        ' None of the three refused posts may have stored T02, which is why this test deletes
        ' nothing.
        Assert.DoesNotContain("T02", site.Column(0))
    End Sub

    <Fact>
    Public Sub EditingLoadsTheMovieAndSavesTheChangeThenReturnsToTheList()
        Dim site As New Browser()
        AddMovie(site, "T03", "乱", "D01")
        Try
            site.Open("movie_property.aspx?movie_id=T03")
            Assert.Contains("<span id=""lbl_movie_id"">T03</span>", site.Html)
            ' An existing movie's id shows as a label, not a text box, so the update post cannot
            ' send a changed id.
            Assert.DoesNotContain("id=""txt_movie_id""", site.Html)
            Assert.Equal({"乱", "D01"}, {site.Field("txt_movie_title"), site.Field("txt_director_id")})
            Assert.Contains("<span id=""lbl_director_name"">黒澤明</span>", site.Html)

            site.Post("txt_movie_title", "麦秋", "txt_director_id", "D02", "txt_number", "300", "btn_update", "更新")
            ' Browser follows the redirect after the update, so Rows reads the list, where the
            ' year stays empty.
            Assert.Contains(New String() {"T03", "麦秋", "", "300", "小津安二郎"}, site.Rows())
        Finally
            DeleteMovie(site, "T03")
        End Try
    End Sub

    <Fact>
    Public Sub DeletingRemovesTheMovieAndReturnsToTheList()
        Dim site As New Browser()
        AddMovie(site, "T04", "夢", "D01")

        DeleteMovie(site, "T04")
        ' The delete post also lands on the list, so its ids can be read at once.
        Assert.Contains("M01", site.Column(0))
        Assert.DoesNotContain("T04", site.Column(0))
    End Sub

    <Fact>
    Public Sub ChangingTheDirectorIdShowsTheDirectorsName()
        Dim site As New Browser()
        site.Open("movie_property.aspx")

        ' Setting __EVENTTARGET to the text box posts back as its change event does, with no
        ' button name in the form.
        site.Post("txt_director_id", "D03", "__EVENTTARGET", "txt_director_id")
        Assert.Contains("<span id=""lbl_director_name"">宮崎駿</span>", site.Html)

        site.Post("txt_director_id", "D99", "__EVENTTARGET", "txt_director_id")
        ' An unknown id shows the same fallback text that getDirectorName gives for D99.
        Assert.Contains("<span id=""lbl_director_name"">該当なし</span>", site.Html)
    End Sub

End Class
