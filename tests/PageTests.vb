Imports System.IO
Imports System.Net
Imports Xunit

' Each job run as a site runs it: a page of site/ served by the host, posted as a browser does.
Public Class PageTests

    <Fact>
    Public Sub MailsTheFormWithWebConfigSettingsAndTokens()
        Dim id = NewId()
        ' "Newsletter=on" is what a browser posts for a ticked checkbox, and the mail reports it
        ' as True. "Send=Send" names the submit button so the page handles its click.
        Post("Default.aspx", {"Your_Name=Ann " & id, "Email=ann@example.org", "Drink=Cocoa", "Size=Large",
                              "Newsletter=on", "Comments=Hi there", "Pick=Yes", "Send=Send"})
        ' Single finds the mail by the unique id and also proves only one stored mail carries it,
        ' though three addresses are listed as recipients.
        Dim mail = Mails(id).Single()
        Assert.Contains("From: <forms@example.com>", mail)
        Assert.Contains("To: <office@example.com>", mail)
        Assert.Contains("Cc: <ann@example.org>", mail)
        Assert.Contains("X-RcptTo: office@example.com, ann@example.org, archive@example.com", mail)
        Assert.Contains("Importance: high", mail)
        Assert.Contains("Dear Ann " & id & "," & vbLf & "your form:", mail)
        ' Values line up at column 13: "Newsletter:" is 11 characters plus one space, and "Your
        ' Name:" is 10 plus two. Lines end in LF only.
        Assert.Contains("Your Name:  Ann " & id & vbLf & "Email:      ann@example.org" & vbLf & "Drink:      Cocoa" &
                        vbLf & "Size:       Large" & vbLf & "Newsletter: True" & vbLf & "Comments:   Hi there", mail)
        Assert.Contains("Regards," & vbLf & "The office", mail)
    End Sub

    <Fact>
    Public Sub ReportsChoicesOnceWithTheLastFieldAfterACheckBoxList()
        Dim id = NewId()
        Post("Default.aspx", {"Your_Name=" & id, "Drink=Coffee", "Extras$0=Tea", "Extras$1=Cake", "Pick=No", "Send=Send"})
        Dim mail = Mails(id).Single()
        Assert.Contains("Drink:      Coffee" & vbLf, mail)
        Assert.DoesNotContain("Cocoa", mail)
        ' Checked items are joined with ", " and Pick follows on the very next line, so each
        ' choice is reported once.
        Assert.Contains("Extras:     Tea, Cake" & vbLf & "Pick:       No" & vbLf, mail)
        ' The XML log row holds the same choices, keyed by the posted field names with their
        ' underscores.
        Dim row = LogRows("form.xml").Single(Function(r) r("Your_Name") = id)
        Assert.Equal("No", row("Pick"))
        Assert.Equal("Coffee", row("Drink"))
    End Sub

    <Fact>
    Public Sub ReportsWhatIsNotChosen()
        Dim id = NewId()
        Post("Default.aspx", {"Your_Name=" & id, "Send=Send"})
        Dim mail = Mails(id).Single()
        ' The wording for nothing chosen differs by field, down to its casing: "Not Selected", "No
        ' items selected" and "Not selected".
        Assert.Contains("Drink:      Not Selected" & vbLf, mail)
        Assert.Contains("Extras:     No items selected" & vbLf & "Pick:       Not selected" & vbLf, mail)
    End Sub

    <Fact>
    Public Sub InvalidPageSendsAndWritesNothing()
        Dim id = NewId()
        ' An empty Your_Name makes the page invalid, so the unique id goes into Email to search
        ' for instead.
        Post("Default.aspx", {"Your_Name=", "Email=" & id & "@example.org", "Send=Send"})
        Assert.Empty(Mails(id))
        ' This passes if form.xml does not exist or if no row's Email starts with the id. AndAlso
        ' keeps LogRows from loading a missing file.
        Assert.False(File.Exists(Path.Combine(Site, "App_Data", "form.xml")) AndAlso
                     LogRows("form.xml").Any(Function(r) r("Email").StartsWith(id)))
    End Sub

    <Fact>
    Public Sub ShapesHtmlFieldsAndAddsTheIdentity()
        Dim id = NewId()
        Post("Fields.aspx", {"Ignored=ignored" & id, "Contact=" & id & "@example.org", "First_Name=Bea", "Last_Name=Lee",
                             "Agree=agreed", "Answer=No", "Colour=Blue", "City=Oslo", "Send=Send"})
        Dim mail = Mails(id).Single()
        Assert.Contains("From: <" & id & "@example.org>", mail)
        Assert.Contains("To: <" & id & "@example.org>", mail)
        Assert.DoesNotContain("ignored" & id, mail)
        ' Labels are padded to "Favourite colour:" (17 characters) plus a space. First_Name is
        ' relabelled "Given name", Last_Name keeps its raw name, and "Secret" is never posted, so
        ' it comes from the page.
        For Each line In {"Given name:       Bea", "Last_Name:        Lee", "Secret:           kept", "Agree:            agreed",
                          "Answer:           No", "Favourite colour: Blue", "City:             Oslo",
                          "IP Address:       127.0.0.1", "Reverse DNS:      localhost"}
            Assert.Contains(line & vbLf, mail)
        Next
    End Sub

    <Fact>
    Public Sub MailToAddrThatIsNotAnAddressSendsNothing()
        Dim id = NewId()
        ' "nobody" has no @, and the id goes into City so that any mail that still went out would
        ' be found.
        Post("Fields.aspx", {"Contact=nobody", "City=" & id, "Send=Send"})
        Assert.Empty(Mails(id))
    End Sub

    <Fact>
    Public Sub EvaluationModeStaysInForce()
        ' The evaluation alert is already in the page served by GET, before any post.
        Assert.Contains("alert('ASP.NET Auto Email", Client.GetStringAsync("Default.aspx").Result)
        Dim id = NewId()
        ' The test expects the value prefixed "tenth" to reach the mail and the one prefixed
        ' "eleventh" to be dropped.
        Post("Fields.aspx", {"Contact=eval@example.org", "City=" & id, "Country=tenth" & id, "Eleventh=eleventh" & id, "Send=Send"})
        Dim mail = Mails(id).Single()
        Assert.Contains("Subject: This message was sent using ASP.NET Auto Email (Trial Version)", mail)
        Assert.Contains("p.s. This message was brought to you", mail)
        Assert.Contains("tenth" & id, mail)
        Assert.DoesNotContain("eleventh" & id, mail)
    End Sub

    <Fact>
    Public Sub HtmlMailFillsItsTemplateOrFallsBackToText()
        Dim id = NewId()
        ' " & Sons" checks escaping: the HTML mail must show &amp; while the text mail keeps the
        ' bare ampersand.
        Post("Html.aspx", {"Your_Name=" & id & " & Sons", "Email=html@example.org", "Send=Send"})
        ' One post to Html.aspx yields several mails, so each is picked by its To line.
        Dim html = Mails(id).Single(Function(m) m.Contains("To: <html@example.com>"))
        Assert.Contains("text/html", html)
        Assert.Contains("<p>Hello " & id & " &amp; Sons,</p>", html)
        Assert.Contains("<table class=""msgtable""", html)
        Assert.Contains(">" & id & " &amp; Sons</td>", html)
        Dim text = Mails(id).Single(Function(m) m.Contains("To: <text@example.com>"))
        Assert.Contains("text/plain", text)
        Assert.Contains("Your Name: " & id & " & Sons", text)
    End Sub

    <Fact>
    Public Sub AutoRespondsToThePosterOnly()
        Dim id = NewId()
        Post("Html.aspx", {"Your_Name=" & id, "Email=" & id & "@example.org", "Send=Send"})
        Dim reply = Mails(id).Single(Function(m) m.Contains("Subject: Auto Response"))
        Assert.Contains("From: <shop@example.com>", reply)
        Assert.Contains("To: <" & id & "@example.org>", reply)
        Assert.Contains("Dear " & id & "," & vbLf & "thank you, we will write to " & id & "@example.org soon.", reply)
        ' No auto response may go out when Email is free text or a comma list of two addresses.
        For Each email In {"not an address", "one@example.org, two@example.org"}
            Dim other = NewId()
            Post("Html.aspx", {"Your_Name=" & other, "Email=" & email, "Send=Send"})
            Assert.DoesNotContain(Mails(other), Function(m) m.Contains("Subject: Auto Response"))
        Next
    End Sub

    <Fact>
    Public Sub RedirectsAfterProcessing()
        ' The client does not follow redirects, so the 302 response itself can be checked.
        Dim response = Post("Html.aspx", {"Your_Name=" & NewId(), "Send=Send"})
        Assert.Equal(HttpStatusCode.Found, response.StatusCode)
        Assert.EndsWith("/Thanks.aspx", response.Headers.Location.ToString())
    End Sub

    <Fact>
    Public Sub AttachesUploadsUpToTheirLimitThenDeletesThem()
        ' CreateDirectory makes the folder if it is missing, so GetDirectories cannot fail. An
        ' equal folder count after the post shows the upload folder was removed.
        Dim id = NewId(), folders = Directory.CreateDirectory("/tmp/autoemail").GetDirectories().Length
        Dim existing = "/tmp/autoemail/small" & id & ".txt"
        ' A file named like the upload, created beforehand, must still read "kept" afterwards.
        File.WriteAllText(existing, "kept")
        Post("Upload.aspx", {"Your_Name=" & id, "Send=Send"},
             Tuple.Create("Small", "small" & id & ".txt", Text.Encoding.ASCII.GetBytes("small file")),
             Tuple.Create("Big", "big" & id & ".txt", New Byte(1048576) {}))
        Dim mail = Mails(id).Single()
        Assert.Contains("There is a file attached -- (small" & id & ".txt)", mail)
        ' The attachment body must be the Base64 of "small file", after LF-separated headers and a
        ' blank line.
        Assert.Contains("filename=""small" & id & ".txt""" & vbLf & "Content-Transfer-Encoding: Base64" & vbLf & vbLf &
                        Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("small file")), mail)
        Assert.DoesNotContain("filename=""big", mail)
        Assert.Equal("kept", File.ReadAllText(existing))
        Assert.Equal(folders, Directory.GetDirectories("/tmp/autoemail").Length)
        File.Delete(existing)
    End Sub

    <Fact>
    Public Sub LogsEachPostToXmlWithoutMail()
        Dim first = NewId(), second = NewId()
        Post("xml/Log.aspx", {"Your_Name=" & first, "Email=a@example.org", "Send=Send"})
        Post("xml/Log.aspx", {"Your_Name=" & second, "Email=b@example.org", "Send=Send"})
        Dim rows = LogRows("log.xml")
        ' Two posts append two rows in posting order, and the client's address and reverse DNS are
        ' logged with them.
        Assert.Equal({first, second}, rows.Select(Function(r) r("Your_Name")))
        Assert.Equal("b@example.org", rows(1)("Email"))
        Assert.Equal("127.0.0.1", rows(1)("IP_Address"))
        Assert.Equal("localhost", rows(1)("Reverse_DNS"))
        Assert.Empty(Mails(first))
    End Sub

    <Fact>
    Public Sub WaitsForPageCodeToInitiate()
        Dim id = NewId()
        ' Posting with the Later button sends nothing. Only Now, whose handler calls Initiate,
        ' makes the mail.
        Post("Manual.aspx", {"Your_Name=" & id, "Later=Later"})
        Assert.Empty(Mails(id))
        Post("Manual.aspx", {"Your_Name=" & id, "Now=Now"})
        Assert.Contains("Your Name: " & id, Mails(id).Single())
    End Sub
End Class
