Imports System.Net.Http
Imports Xunit

''' <summary>
''' Sends requests to the page that start.sh serves; each test starts from an empty table.
''' </summary>
Public Class PreferenceDataTests
    Private Const PageUrl As String = "http://127.0.0.1:8080/preferencedata.aspx"
    Private Shared ReadOnly Client As New HttpClient

    ''' <summary>
    ''' xUnit creates a new instance for each test, so this constructor empties the settings table
    ''' before every test runs.
    ''' </summary>
    Public Sub New()
        Sql("delete from materialbarcodereadingsetting")
    End Sub

    Private Shared Function Sql(query As String) As String
        ' Runs one statement through the mariadb command-line client against the pos database; -N
        ' drops the column header, so a single value comes back as that value alone.
        Dim info As New ProcessStartInfo("mariadb", {"-N", "pos", "-e", query}) With {.RedirectStandardOutput = True}
        Using p = Process.Start(info)
            ' Output is read to the end before waiting, so the child cannot block on a full pipe
            ' while the test waits for it to exit.
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
            Return output.Trim()
        End Using
    End Function

    Private Shared Async Function Load() As Task(Of String)
        Return Await Client.GetStringAsync(PageUrl & "?action=LoadBarcodeSetting")
    End Function

    Private Shared Async Function Post(form As String) As Task(Of String)
        Dim content As New StringContent(form, Text.Encoding.UTF8, "application/x-www-form-urlencoded")
        Dim reply = Await Client.PostAsync(PageUrl, content)
        ' A non-success status throws here and fails the test, so an error page is never compared
        ' as if it were a reply.
        reply.EnsureSuccessStatusCode()
        Return Await reply.Content.ReadAsStringAsync()
    End Function

    Private Shared Function Json(ParamArray values As Integer()) As String
        Dim keys = {"materialcodestartposition", "materailcodenodigit", "amountstartposition", "amountnodigit",
                    "nodecimalforamount", "pricestartposition", "pricenodigit", "nodecemalforprice", "istotalpriceincode"}
        ' Pairs each of the nine keys, in this fixed order, with the value at the same index,
        ' written as a quoted string; Json(1, 0, ...) starts
        ' {"materialcodestartposition":"1","materailcodenodigit":"0".
        Return "{" & String.Join(",", keys.Select(Function(k, i) $"""{k}"":""{values(i)}""")) & "}"
    End Function

    <Fact>
    Public Async Function LoadGivesDefaultsWithNoRowStored() As Task
        ' With no row stored, the defaults are 1 for the first and last fields and 0 for the rest.
        Assert.Equal(Json(1, 0, 0, 0, 0, 0, 0, 0, 1), Await Load())
    End Function

    <Fact>
    Public Async Function RequestsGiveTheirConnectionBackToThePool() As Task
        For i = 1 To 10
            Await Load()
        Next
        Assert.Equal("1", Sql("select count(*) from information_schema.processlist where user = 'pos'"))
    End Function

    <Fact>
    Public Async Function SaveInsertsRowOneAndEchoesTheSettings() As Task
        Dim expected = Json(2, 6, 8, 5, 3, 13, 6, 2, 1)
        ' Form fields map to the keys in order, from mcPosition to materialcodestartposition
        ' through pricePerUnit to istotalpriceincode, and the reply echoes the saved values.
        Assert.Equal(expected, Await Post("action=SaveConfigBarcode&mcPosition=2&mcDegit=6&maPosition=8&maDegit=5" &
                                          "&maDecimal=3&mpPosition=13&mpDegit=6&mpDecimal=2&pricePerUnit=1"))
        ' The first save creates the row with id 1.
        Assert.Equal("1", Sql("select id from materialbarcodereadingsetting"))
        Assert.Equal(expected, Await Load())
    End Function

    <Fact>
    Public Async Function SecondSaveUpdatesTheStoredRow() As Task
        Await Post("action=SaveConfigBarcode&mcPosition=2&mcDegit=6&pricePerUnit=1")
        Await Post("action=SaveConfigBarcode&mcPosition=4&mcDegit=7&mpDecimal=3")
        Assert.Equal("1", Sql("select count(*) from materialbarcodereadingsetting"))
        ' Fields left out of the second post are stored as 0 instead of being kept, so the earlier
        ' pricePerUnit=1 becomes 0.
        Assert.Equal(Json(4, 7, 0, 0, 0, 0, 0, 3, 0), Await Load())
    End Function

    <Fact>
    Public Async Function NonNumericOrAbsentFieldIsSavedAsZero() As Task
        Dim expected = Json(0, 4, 0, 0, 0, 0, 0, 0, 0)
        ' Both mcPosition=abc and every absent field come back as 0, in the reply and again once
        ' stored.
        Assert.Equal(expected, Await Post("action=SaveConfigBarcode&mcPosition=abc&mcDegit=4"))
        Assert.Equal(expected, Await Load())
    End Function

    <Fact>
    Public Async Function OtherOrMissingActionGivesEmptyReply() As Task
        ' An unknown action and a missing action both give an empty body and write no row.
        Assert.Equal("", Await Client.GetStringAsync(PageUrl & "?action=Other&mcPosition=5"))
        Assert.Equal("", Await Client.GetStringAsync(PageUrl))
        Assert.Equal("0", Sql("select count(*) from materialbarcodereadingsetting"))
    End Function
End Class
