'Drives the running page as a browser does: the HTML it shows, and its form's fields as a browser would post them.
Public Class PageBrowser
    ''' <summary>
    ''' One client lives as long as this browser, so cookies the page sets, such as the session
    ''' cookie, are sent again on each later request.
    ''' </summary>
    Private ReadOnly client As New HttpClient()
    Private ReadOnly url As String
    ''' <summary>
    ''' Holds the body of the last response; Show replaces it on every request.
    ''' </summary>
    Public Html As String
    ''' <summary>
    ''' This is a list rather than a dictionary because a name can repeat, one entry per grid row or
    ''' ticked item. The entries keep the order they had in the HTML, which is the order Values
    ''' returns them in.
    ''' </summary>
    Public Fields As New List(Of KeyValuePair(Of String, String))

    Public Sub New(Optional path As String = "/settingKDS.aspx")
        ' The KDS_URL environment variable, if set, overrides the local host. Every later Post
        ' goes to this same URL.
        url = If(Environment.GetEnvironmentVariable("KDS_URL"), "http://127.0.0.1:8080") & path
        Show(client.GetAsync(url).Result)
    End Sub

    'Posts the form, as an AutoPostBack control (eventTarget) or a button does.
    Public Sub Post(Optional eventTarget As String = "", Optional button As String = Nothing)
        'What the page's script does on submit: the ticked values of each list go into its hidden field.
        For Each list In {"chkbProductGroup:SelProductGroupIDList", "chkbProductDept:SelProductDeptIDList", "chkbProduct:SelProductIDList"}
            ' For example, "chkbProduct:SelProductIDList" splits into the checkbox list's name
            ' prefix and the name of its hidden field.
            Dim names() As String = list.Split(":"c)
            ' The ticked items are posted as names such as "chkbProductGroup$0" and
            ' "chkbProductGroup$1". Ticks of 10 and 11 give "10,11"; no ticks give an empty
            ' string.
            SetField(names(1), String.Join(",", From f In Fields Where f.Key.StartsWith(names(0) & "$") Select f.Value))
        Next
        SetField("__EVENTTARGET", eventTarget)
        ' The fields are copied, so the clicked button's name does not stay in Fields and get sent
        ' with later posts.
        Dim posted As New List(Of KeyValuePair(Of String, String))(Fields)
        ' Show drops every submit input because a browser sends a button only when it is clicked,
        ' so the clicked button is added here with any value.
        If button IsNot Nothing Then posted.Add(New KeyValuePair(Of String, String)(button, "x"))
        Show(client.PostAsync(url, New FormUrlEncodedContent(posted)).Result)
    End Sub

    'Ticks the item of a CheckBoxList that has this value and posts, as its AutoPostBack does.
    Public Sub Tick(list As String, value As String, Optional postBack As Boolean = True)
        ' Group 1 captures the item's full name, such as "chkbProductDept$1". The pattern expects
        ' the name attribute to come before the value attribute in the rendered tag.
        Dim m As Match = Regex.Match(Html, "name=""(" & Regex.Escape(list) & "\$\d+)""[^>]*value=""" & value & """")
        Assert.True(m.Success, list & " lists no " & value)
        ' With postBack False, several ticks can be gathered and then sent together by the next
        ' Post.
        Fields.Add(New KeyValuePair(Of String, String)(m.Groups(1).Value, value))
        ' The event target is the ticked item's own name, which is what an AutoPostBack checkbox
        ' list sends.
        If postBack Then Post(m.Groups(1).Value)
    End Sub

    Public Sub SetField(name As String, ParamArray values() As String)
        ' Existing entries are replaced. Several values give one entry per row in order, so
        ' SetField("txtDelayTime", "", "3") sets row 1 to empty and row 2 to 3. Passing no values
        ' removes the field.
        Fields.RemoveAll(Function(f) f.Key = name)
        For Each v In values
            Fields.Add(New KeyValuePair(Of String, String)(name, v))
        Next
    End Sub

    Public Function Values(name As String) As String()
        Return (From f In Fields Where f.Key = name Select f.Value).ToArray()
    End Function

    Public Function Shows(id As String) As Boolean
        Return Html.Contains("id=""" & id & """")
    End Function

    Private Sub Show(response As HttpResponseMessage)
        ' The body is read before the status check, so a failing response shows its page in the
        ' assert message.
        Html = response.Content.ReadAsStringAsync().Result
        Assert.True(response.IsSuccessStatusCode, Html)
        ' Fields are rebuilt from every response, so edits must be made again after each post.
        Fields.Clear()
        ' Singleline lets a select's options span several lines. The lazy ".*?" stops each select
        ' at its own closing tag.
        For Each m As Match In Regex.Matches(Html, "<input\b[^>]*>|<select\b.*?</select>", RegexOptions.Singleline)
            Dim tag As String = m.Value, name As String = Attr(tag, "name")
            If name Is Nothing Then Continue For
            If tag.StartsWith("<select") Then
                Dim options = Regex.Matches(tag, "<option\b[^>]*>").Cast(Of Match)().Select(Function(o) o.Value).ToList()
                ' A single-select list posts the option marked selected, or its first option if
                ' none is marked, as a browser does. A list with no options posts nothing.
                Dim chosen = If(options.FirstOrDefault(Function(o) Regex.IsMatch(o, "\sselected\b")), options.FirstOrDefault())
                If chosen IsNot Nothing Then Fields.Add(New KeyValuePair(Of String, String)(name, Attr(chosen, "value")))
            Else
                Dim type As String = If(Attr(tag, "type"), "text").ToLower()
                ' Submit inputs, unchecked checkboxes and unchecked radio buttons are left out, as
                ' a browser leaves them out.
                If type = "submit" OrElse ((type = "checkbox" OrElse type = "radio") AndAlso Not Regex.IsMatch(tag, "\schecked\b")) Then Continue For
                ' A checkbox without a value attribute posts "on", and any other input without one
                ' posts an empty string.
                Fields.Add(New KeyValuePair(Of String, String)(name, If(Attr(tag, "value"), If(type = "checkbox", "on", ""))))
            End If
        Next
    End Sub

    Private Shared Function Attr(tag As String, name As String) As String
        ' The attribute name must follow whitespace, and its value may be in double or single
        ' quotes. Only one of groups 2 and 3 matches, so joining them yields the value, with
        ' entities decoded. A missing attribute gives Nothing, which callers replace with a
        ' default.
        Dim m As Match = Regex.Match(tag, "\s" & name & "\s*=\s*(""([^""]*)""|'([^']*)')", RegexOptions.IgnoreCase)
        Return If(m.Success, WebUtility.HtmlDecode(m.Groups(2).Value & m.Groups(3).Value), Nothing)
    End Function
End Class

'The test data in MariaDB: two shops, groups, departments and products, three KDS computers and two printers.
Public Module TestData
    Public Const Connection As String = "server=127.0.0.1;database=kds;uid=kds;pwd=kds;SslMode=None"

    Public Sub Seed(Optional more As String = "")
        Run("DELETE FROM KDSProductSetting; DELETE FROM Product; DELETE FROM ProductDept; DELETE FROM ProductGroupShop; " &
            "DELETE FROM ProductGroup; DELETE FROM ProductLevel; DELETE FROM KDSComputer; DELETE FROM Printer; " &
            "INSERT INTO ProductLevel VALUES (1, 'S01', 'Main Shop', 0), (2, 'S02', 'Second Shop', 0), (3, 'S03', 'Closed Shop', 1); " &
            "INSERT INTO ProductGroup VALUES (10, 'G1', 'Food', 0), (11, 'G2', 'Drink', 0); " &
            "INSERT INTO ProductGroupShop VALUES (10, 1), (11, 1), (10, 2); " &
            "INSERT INTO ProductDept VALUES (20, 10, 'D1', 'Noodle', 0), (21, 10, 'D2', 'Rice', 0), (22, 11, 'D3', 'Coffee', 0); " &
            "INSERT INTO Product VALUES (30, 20, 'P1', 'Pad Thai', 0), (31, 20, 'P2', 'Tom Yum', 0), (32, 21, 'P3', 'Fried Rice', 0), (33, 22, 'P4', 'Latte', 0); " &
            "INSERT INTO KDSComputer VALUES (1, 'Kitchen 1'), (2, 'Kitchen 2'), (3, 'Bar'); " &
            "INSERT INTO Printer VALUES (1, 'Kitchen Printer'), (2, 'Bar Printer'); " & more)
    End Sub

    Public Sub Run(sql As String)
        Using cnn As New MySqlConnection(Connection)
            cnn.Open()
            Call New MySqlCommand(sql, cnn).ExecuteNonQuery()
        End Using
    End Sub

    'The rows of a query, each as its columns' values joined with "|".
    Public Function Rows(sql As String) As String()
        Dim result As New List(Of String)
        Using cnn As New MySqlConnection(Connection)
            cnn.Open()
            Using reader = New MySqlCommand(sql, cnn).ExecuteReader()
                While reader.Read()
                    result.Add(String.Join("|", Enumerable.Range(0, reader.FieldCount).Select(Function(i) Convert.ToString(reader(i), Globalization.CultureInfo.InvariantCulture))))
                End While
            End Using
        End Using
        Return result.ToArray()
    End Function
End Module
