Imports System.Diagnostics
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports Mono.Data.Sqlite
Imports Xunit
Imports ImportPlayerParticipationXML
Imports StandIn = SqlServerStandIn.SqlServerStandIn

Public Class ImportTests
    Implements IDisposable

    Private Shared ReadOnly XmlPath As String = Path.GetFullPath("PlayerParticipation.xml")
    Private ReadOnly dbFile As String = Path.GetTempFileName()
    Private ReadOnly server As String
    Private ReadOnly form As New ImportPPXML

    Public Sub New()
        ' A fresh stand-in database on a free port of 127.0.0.1 for each test.
        server = "127.0.0.1," & New StandIn("PP", dbFile, Path.GetFullPath("PlayerParticipation.sql")).Start(0)
    End Sub

    <Fact>
    Public Sub EmptyServerIsReported()
        ShowForm("", XmlPath)
        Assert.Equal({"Missing Input Data", "Database Server is missing."}, ClickAndReadMessage("Button1"))
        Assert.Equal(0, Rows("SELECT * FROM Game").Count)
    End Sub

    <Fact>
    Public Sub ImportDataFillsTheDatabase()
        ShowForm(server, XmlPath)
        Assert.Equal("Done Importing Data!", ClickAndReadMessage("Button1")(1))

        Assert.Equal({"29000|PIT|MIA"}, Rows("SELECT GameKey, HomeClubCode, VisitClubCode FROM Game"))
        Assert.Equal({"North|12", "South|-3", "East|0", "West|7"}, Rows("SELECT EndZone, [Offset] FROM Game_Offset ORDER BY rowid"))
        ' MatchedWithImage and IsMCPlay: "true" and "1" give 1, "false" 0, absent NULL; VideoType is in no row.
        Assert.Equal({"36|1|0|NULL|J.Reed kicks 65 yards to MIA 0, O'Neil returns.", "58|1|NULL|NULL|NULL"},
                     Rows("SELECT PlayId, MatchedWithImage, IsMCPlay, VideoType, PlayDescription FROM Game_Play ORDER BY PlayId"))
        ' QB in any case gives QB; else cut before the first "/", else "\", else "-"; else the whole value.
        Assert.Equal({"qb/wr|QB", "DE-OLB/LB|DE-OLB", "G\T|G", "T-G|T", "WR|WR"},
                     Rows("SELECT Position, DelimitedPos FROM Game_Roster ORDER BY UniformNumber"))
        Assert.Equal({"36|MIA|2006-09-08 00:00:00", "58|PIT|NULL"},
                     Rows("SELECT PlayId, ClubCode, CAST(InsertDate AS text) FROM Game_Play_Player ORDER BY PlayId"))
    End Sub

    <Fact>
    Public Sub ReimportReplacesTheGame()
        ShowForm(server, XmlPath)
        ClickAndReadMessage("Button1")
        ' The same game again, its Game row without a WestOffset column.
        form.Controls("txtXMLPath").Text = Path.GetTempFileName()
        File.WriteAllText(form.Controls("txtXMLPath").Text, File.ReadAllText(XmlPath).Replace("<WestOffset>7</WestOffset>", ""))
        Assert.Equal("Done Importing Data!", ClickAndReadMessage("Button1")(1))

        Assert.Equal({"1|3|2|5|2"}, Rows("SELECT (SELECT COUNT(*) FROM Game), (SELECT COUNT(*) FROM Game_Offset), " &
                     "(SELECT COUNT(*) FROM Game_Play), (SELECT COUNT(*) FROM Game_Roster), (SELECT COUNT(*) FROM Game_Play_Player)"))
    End Sub

    <Fact>
    Public Sub FiveArgumentsImportUnattendedAndEnd()
        Dim program As Process = Start(server, "PP", "sa", "secret", XmlPath)
        Assert.True(program.WaitForExit(60000), "the unattended run did not end")
        Assert.Equal(2, Rows("SELECT * FROM Game_Play").Count)
    End Sub

    <Fact>
    Public Sub BrowsePutsTheChosenFileIntoThePathField()
        ShowForm(server, "")
        Dim title As String = Nothing
        ClickAndHandleDialog("btnBrowse", Sub(dialog)
                                              title = dialog.Text
                                              dialog.Controls.OfType(Of ComboBox).First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso Not c.Text.StartsWith("XML files")).Text = XmlPath
                                              dialog.Controls.OfType(Of Button).First(Function(b) b.Text = "Open").PerformClick()
                                          End Sub)
        Assert.Equal("Select the Player Participation XML file to Import", title)
        Assert.Equal(XmlPath, form.Controls("txtXMLPath").Text)
    End Sub

    <Fact>
    Public Sub TheWindowOpensAndExitEndsTheProgram()
        Dim program As Process = Start()
        Dim window As String = Xdotool("search --sync --onlyvisible --name ""Import Player Participation XML""")
        ' The middle of the Exit button, scaled from the designed client size to the window's size.
        Dim exitButton As Rectangle = form.Controls("btnExit").Bounds
        Dim size As String() = Xdotool("getwindowgeometry --shell " & window).Split(ControlChars.Lf)
        Dim x As Integer = (exitButton.X + exitButton.Width \ 2) * CInt(size(3).Split("="c)(1)) \ form.ClientSize.Width
        Dim y As Integer = (exitButton.Y + exitButton.Height \ 2) * CInt(size(4).Split("="c)(1)) \ form.ClientSize.Height
        Xdotool("mousemove --window " & window & " " & x & " " & y & " click 1")
        Assert.True(program.WaitForExit(30000), "Exit did not end the program")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
    End Sub

    Private Sub ShowForm(ByVal server As String, ByVal xmlPath As String)
        form.Show()
        form.Controls("txtDBServer").Text = server
        form.Controls("txtDBName").Text = "PP"
        form.Controls("txtUName").Text = "sa"
        form.Controls("txtUPwd").Text = "secret"
        form.Controls("txtXMLPath").Text = xmlPath
    End Sub

    ''' <summary>Clicks the button and returns the caption and text of the message box it shows, closing it.</summary>
    Private Function ClickAndReadMessage(ByVal button As String) As String()
        Dim seen As String() = Nothing
        ClickAndHandleDialog(button, Sub(box)
                                         seen = {box.Text, CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))}
                                         box.Close()
                                     End Sub)
        Return seen
    End Function

    ''' <summary>Clicks the button and hands the modal form that it opens to handle, from a timer.</summary>
    Private Sub ClickAndHandleDialog(ByVal button As String, ByVal handle As Action(Of Form))
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each dialog As Form In Application.OpenForms
                                       If TypeOf dialog IsNot ImportPPXML Then
                                           timer.Stop()
                                           handle(dialog)
                                           Exit For
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Try
            CType(form.Controls(button), Button).PerformClick()
        Finally
            timer.Stop()
        End Try
    End Sub

    Private Shared Function Start(ByVal ParamArray arguments As String()) As Process
        Dim info As New ProcessStartInfo("mono", String.Join(" ", {GetType(ImportPPXML).Assembly.Location}.Concat(arguments).Select(Function(a) """" & a & """")))
        info.UseShellExecute = False
        Return Process.Start(info)
    End Function

    Private Shared Function Xdotool(ByVal arguments As String) As String
        Dim info As New ProcessStartInfo("timeout", "20 xdotool " & arguments)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Using tool As Process = Process.Start(info)
            Return tool.StandardOutput.ReadToEnd().Trim()
        End Using
    End Function

    ''' <summary>The rows of a query on the stand-in's SQLite file, columns joined by "|", NULL as NULL.</summary>
    Private Function Rows(ByVal sql As String) As List(Of String)
        Dim result As New List(Of String)
        Using connection As New SqliteConnection("Data Source=" & dbFile), cmd As New SqliteCommand(sql, connection)
            connection.Open()
            Using reader As SqliteDataReader = cmd.ExecuteReader()
                While reader.Read()
                    Dim values(reader.FieldCount - 1) As String
                    For i As Integer = 0 To reader.FieldCount - 1
                        values(i) = If(reader.IsDBNull(i), "NULL", Convert.ToString(reader.GetValue(i)))
                    Next
                    result.Add(String.Join("|", values))
                End While
            End Using
        End Using
        Return result
    End Function

End Class
