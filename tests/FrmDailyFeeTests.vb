''' <summary>
''' FrmDailyFee.aspx as a browser uses it, at SITE_URL (run.sh test starts the site there), on the data
''' of src/App_Data/ObbeNor.sql.
''' </summary>
Public Class FrmDailyFeeTests
    ''' <summary>
    ''' One shared client; all page state between requests travels in the posted hidden fields.
    ''' </summary>
    Private Shared ReadOnly Client As New HttpClient
    Private Shared ReadOnly Url As String = Environment.GetEnvironmentVariable("SITE_URL")
    ''' <summary>
    ''' Cells: empty tick box, code, name, lodging, meals; rank 04 has no lodging, so its cell is
    ''' blank.
    ''' </summary>
    Private Shared ReadOnly AllRows As String() = {"|01|簡任|2,000|550", "|02|薦任|1,600|450", "|03|委任|1,400|400", "|04|雇員||350"}

    Private Shared Function OpenPage() As String
        Return Client.GetStringAsync(Url).Result
    End Function

    ''' <summary>Posts the page's hidden fields back, with the given "name=value" fields.</summary>
    Private Shared Function PostBack(ByVal html As String, ByVal ParamArray fields As String()) As String
        ' Gathers every hidden field by name, HTML-decoded, so it posts back as rendered.
        Dim form As Dictionary(Of String, String) = Regex.Matches(html, "type=""hidden"" name=""(\w+)"" id=""\w+"" value=""([^""]*)""").
            ToDictionary(Function(m) m.Groups(1).Value, Function(m) WebUtility.HtmlDecode(m.Groups(2).Value))
        For Each field As String In fields
            ' Overrides or adds a field; "DDLRankLevel=" posts an empty value.
            form(field.Split("="c)(0)) = field.Split("="c)(1)
        Next
        Return Client.PostAsync(Url, New FormUrlEncodedContent(form)).Result.Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>Each grid row as the text of its cells joined by "|"; the first cell holds the tick box.</summary>
    Private Shared Function GridRows(ByVal html As String) As String()
        ' Only rows opening with a td match, which skips a header row; tags are stripped, so the
        ' tick box cell is empty.
        Return Regex.Matches(html, "<tr>\s*<td>(.*?)</tr>", RegexOptions.Singleline).
            Select(Function(tr) String.Join("|", Regex.Matches(tr.Value, "<td>(.*?)</td>").Select(Function(td) Regex.Replace(td.Groups(1).Value, "<[^>]*>", "")))).ToArray
    End Function

    ''' <summary>The tick box's field for the grid row that shows the rank code.</summary>
    Private Shared Function Tick(ByVal html As String, ByVal ralCode As String) As String
        ' Finds the checkbox ending in ctl_Select whose next cell is the code, and ticks it.
        Return Regex.Match(html, "name=""([^""]*ctl_Select)"" /></td><td>" & ralCode & "<").Groups(1).Value & "=on"
    End Function

    Private Shared Function PressOK(ByVal html As String, ByVal ParamArray ticks As String()) As String
        ' Clears the rank filter, then presses OK with the given rows ticked.
        Return PostBack(html, {"DDLRankLevel=", "BtnOK=OK"}.Concat(ticks.Select(Function(code) Tick(html, code))).ToArray)
    End Function

    <Fact>
    Public Sub OpeningListsEveryRankAndItsAmountOfEachKind()
        Dim html As String = OpenPage()
        ' A blank entry with an empty value, then ranks by code.
        Assert.Equal({"|......", "01|簡任", "02|薦任", "03|委任", "04|雇員"},
                     Regex.Matches(html, "<option[^>]*value=""(\w*)"">(.*?)</option>").Select(Function(m) m.Groups(1).Value & "|" & m.Groups(2).Value))
        Assert.Equal(AllRows, GridRows(html))
    End Sub

    <Fact>
    Public Sub ChoosingARankShowsOnlyItsRowAndTheBlankChoiceShowsAll()
        ' __EVENTTARGET stands for the list's own post-back on change.
        Dim html As String = PostBack(OpenPage(), "__EVENTTARGET=DDLRankLevel", "DDLRankLevel=03")
        Assert.Equal({"|03|委任|1,400|400"}, GridRows(html))
        Assert.Equal(AllRows, GridRows(PostBack(html, "__EVENTTARGET=DDLRankLevel", "DDLRankLevel=")))
    End Sub

    <Fact>
    Public Sub OKHandsBackTheTickedRanksLodgingAndMealsWithoutSeparators()
        Assert.Equal("<script  language=""javascript"">returnValue = '2000|550';window.close();</script>", PressOK(OpenPage(), "01"))
    End Sub

    <Fact>
    Public Sub OKTakesTheFirstTickedRowABlankAmountAsZeroAndNoTickAsNothing()
        Dim html As String = OpenPage()
        ' 02 wins: the first ticked row in grid order, not tick order.
        Assert.Contains("returnValue = '1600|450';", PressOK(html, "04", "02"))
        ' Rank 04's blank lodging comes back as 0.
        Assert.Contains("returnValue = '0|350';", PressOK(html, "04"))
        ' With nothing ticked, no script is returned and the full grid shows again.
        Dim untouched As String = PressOK(html)
        Assert.DoesNotContain("returnValue", untouched)
        Assert.Equal(AllRows, GridRows(untouched))
    End Sub
End Class
