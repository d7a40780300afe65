Imports Xunit

' SSMessage on its example page (MessageBox.aspx): an error box with OK and an attention box with YES and NO.
Public Class MessageBoxTests

    ''' <summary>
    ''' One visit checks both boxes: OkBox shows the error icon and only btnOK, while YesNoBox shows
    ''' the warning icon and only btnYES and btnNO. The charset is read from the response header,
    ''' not from the markup.
    ''' </summary>
    <Fact> Public Sub Boxes_ShowTitleMessageIconAndTheirButtons()
        Dim page As String = New Browser().Open("/MessageBox.aspx")
        Assert.Contains("class=msTitle>ScandAll21</TD>", page)
        Assert.Contains("<span id=""OkBox_lblmsg"">テンプレート情報が不正です。</span>", page)
        Assert.Contains("<IMG src='images/error.gif' >", page)
        Assert.Contains("<IMG src='images/warning.gif' >", page)
        Assert.Contains("name=""OkBox$btnOK""", page)
        Assert.DoesNotContain("name=""OkBox$btnYES""", page)
        Assert.Contains("name=""YesNoBox$btnYES""", page)
        Assert.Contains("name=""YesNoBox$btnNO""", page)
        Assert.DoesNotContain("name=""YesNoBox$btnOK""", page)
        Assert.Equal("utf-8", New Net.Http.HttpClient().GetAsync(Site & "/MessageBox.aspx").Result.Content.Headers.ContentType.CharSet)
        Assert.Equal(43, New Net.Http.HttpClient().GetByteArrayAsync(Site & "/images/warning.gif").Result.Length)
    End Sub

    <Theory>
    <InlineData("OkBox$btnOK", "<span id=""OkBox_lblmsg"">OKButtonPressed</span>")>
    <InlineData("YesNoBox$btnYES", "<span id=""YesNoBox_lblmsg"">YESButtonPressed</span>")>
    <InlineData("YesNoBox$btnNO", "<span id=""YesNoBox_lblmsg"">NOButtonPressed</span>")>
    Public Sub PressingAButton_RaisesItsEventOnThePage(ByVal button As String, ByVal shown As String)
        Dim browser As New Browser
        ' The page is opened first so that the browser holds its hidden fields, which the postback
        ' needs. Post then sends those fields with the button's name (the value "x" is arbitrary),
        ' so ASP.NET raises that button's click, and the handler writes the event's name into the
        ' box's label.
        browser.Open("/MessageBox.aspx")
        Assert.Contains(shown, browser.Post("/MessageBox.aspx", button, "x"))
    End Sub

End Class
