' Loads a player-participation XML file into a DataSet and copies its game, end-zone offsets,
' plays, roster and play-player tables into SQL Server through stored procedures. The server,
' database, login and file path come from the form's text boxes, or from five command-line
' arguments read at load time; in that case the import runs at once and the process ends.
' Button1_Click drives the import over one open connection. It deletes the game's existing rows by
' key and then inserts in a fixed order. GetColumnValue and doesColumnExist turn absent columns or
' null cells into DBNull, so every procedure parameter is still sent.
Imports System.IO
Imports System.Data.SqlClient

Public Class ImportPPXML

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    <STAThread()> _
    Public Shared Sub Main()

        Application.Run(New ImportPPXML)

    End Sub

    ''' <summary>
    ''' Set to True only by the Load handler when arguments are supplied; it decides whether the
    ''' import ends with a message box or by terminating the process.
    ''' </summary>
    Private usingCommandParameters As Boolean

    ''' <summary>
    ''' All database work uses stored procedures with parameters. The order is delete, game,
    ''' offsets, plays, roster, play-players, so the game row is written before anything keyed to
    ''' it.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles Button1.Click
        'needs x number of parameters to run
        'either from a schedule or a shortcut

        Dim FS As New FileStream(Me.txtXMLPath.Text, FileMode.Open, FileAccess.Read)

        Dim strHomeClub, strVisitClub As String
        ' These are typed Object so they can hold either the column's value or DBNull.Value, which
        ' AddWithValue sends as SQL NULL.
        Dim roster_club, roster_uni, roster_gsis_id, roster_name, roster_pos, roster_status, roster_delimPos As Object
        Dim play_id, play_seq, play_type, play_desc, play_quarter, play_clocktime, play_pc_team, play_pre_pbp As Object
        Dim down, togo, yard_line As Object
        Dim play_tod, matched, playIndex, isMC As Object
        Dim gplayer_club, gplayer_uni, gplayer_playid, gplayer_player_id As Object
        Dim gplayer_insert_index As Object
        Dim gplayer_insert_date, gplayer_userid As Object
        Dim play_video_type As Object
        Dim dsPPState As DataSet
        Dim row As DataRow
        Dim x As Integer
        Dim cmd As SqlCommand
        Dim gameKey As String
        Dim posdelimiterPos As Integer
        ' The connection string uses SQL authentication built from the text boxes; it is only
        ' assembled here and not opened until after the XML has been read.
        Dim MyConnection As New SqlConnection("Persist Security Info=False;" & _
            "User ID=" & Me.txtUName.Text & ";Password=" & Me.txtUPwd.Text & _
            ";Initial Catalog=" & Me.txtDBName.Text & ";Data Source=" & Me.txtDBServer.Text & _
            ";Connect Timeout=15;Packet Size=4096")

        ' The file stream was already opened above, so it is closed before leaving. An empty or
        ' missing path has already thrown from the FileStream constructor before this check.
        If Me.txtDBServer.Text = "" Then
            FS.Close()
            MsgBox("Database Server is missing.", MsgBoxStyle.Exclamation, "Missing Input Data")
            Exit Sub
        End If

        dsPPState = New DataSet
        Try
            ' ReadXml infers tables from element names. The code below requires tables named Game,
            ' Game_Plays, Game_Roster and Game_Play_Player; if one is absent, Tables returns
            ' Nothing and the import throws at that step.
            dsPPState.ReadXml(FS)
        Finally
            FS.Close()
        End Try

        'delete existing data for this game
        MyConnection.Open()
        Try
            ' Only the first Game row is used, and its GameKey ties every later insert to this
            ' game. A file with no Game row throws here, before anything is deleted.
            row = dsPPState.Tables("Game").Rows(0)
            ' Unlike the per-row fields below, these columns are read directly, so a file without
            ' them throws instead of sending NULL.
            strVisitClub = row("VisitClubCode")
            strHomeClub = row("HomeClubCode")

            gameKey = row("GameKey")

            ' Deleting first makes re-importing the same file replace the game's data instead of
            ' adding a second copy.
            cmd = New SqlCommand("p_delGame", MyConnection)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@GameKey", gameKey)
            cmd.ExecuteNonQuery()

            'Insert Game
            cmd = New SqlCommand("p_insertGame", MyConnection)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Parameters.AddWithValue("@GameKey", gameKey)
            cmd.Parameters.AddWithValue("@HomeClubCode", strHomeClub)
            cmd.Parameters.AddWithValue("@VisitClubCode", strVisitClub)
            ' The date goes to the procedure as a datetime, so no culture formats it as text.
            cmd.Parameters.AddWithValue("@GameDate", CDate(row("GameDate")))
            cmd.ExecuteNonQuery()

            'Insert Offsets
            If doesColumnExist(dsPPState, "Game", "NorthOffset") Then
                cmd = NewOffsetCommand(MyConnection, gameKey, "North", row("NorthOffset"))
                cmd.ExecuteNonQuery()
            End If
            If doesColumnExist(dsPPState, "Game", "SouthOffset") Then
                cmd = NewOffsetCommand(MyConnection, gameKey, "South", row("SouthOffset"))
                cmd.ExecuteNonQuery()
            End If
            If doesColumnExist(dsPPState, "Game", "EastOffset") Then
                cmd = NewOffsetCommand(MyConnection, gameKey, "East", row("EastOffset"))
                cmd.ExecuteNonQuery()
            End If
            If doesColumnExist(dsPPState, "Game", "WestOffset") Then
                cmd = NewOffsetCommand(MyConnection, gameKey, "West", row("WestOffset"))
                cmd.ExecuteNonQuery()
            End If

            'Insert Game_Plays
            For x = 0 To dsPPState.Tables("Game_Plays").Rows.Count - 1
                row = dsPPState.Tables("Game_Plays").Rows(x)
                ' GetColumnValue makes every play field optional: an absent column and an empty
                ' cell both arrive at the procedure as NULL.
                play_id = GetColumnValue(dsPPState, row, "Game_Plays", "PlayId")
                play_seq = GetColumnValue(dsPPState, row, "Game_Plays", "Sequence")
                play_type = GetColumnValue(dsPPState, row, "Game_Plays", "PlayType")
                play_video_type = GetColumnValue(dsPPState, row, "Game_Plays", "VideoType")
                down = GetColumnValue(dsPPState, row, "Game_Plays", "Down")
                togo = GetColumnValue(dsPPState, row, "Game_Plays", "YardsToGo")
                yard_line = GetColumnValue(dsPPState, row, "Game_Plays", "YardLine")
                play_desc = GetColumnValue(dsPPState, row, "Game_Plays", "PlayDescription")
                play_clocktime = GetColumnValue(dsPPState, row, "Game_Plays", "ClockTime")
                play_quarter = GetColumnValue(dsPPState, row, "Game_Plays", "Quarter")
                play_pc_team = GetColumnValue(dsPPState, row, "Game_Plays", "PossessionTeam")
                play_pre_pbp = GetColumnValue(dsPPState, row, "Game_Plays", "PrePlayByPlay")
                play_tod = GetColumnValue(dsPPState, row, "Game_Plays", "TimeOfDay")
                matched = GetColumnValue(dsPPState, row, "Game_Plays", "MatchedWithImage")
                ' Values inferred from XML are usually text, so CBool turns "true" into 1 and
                ' "false" into 0 before they are sent; null stays DBNull.
                If Not IsDBNull(matched) Then 'convert bit to int
                    matched = IIf(CBool(matched), 1, 0)
                End If
                playIndex = GetColumnValue(dsPPState, row, "Game_Plays", "Index")
                isMC = GetColumnValue(dsPPState, row, "Game_Plays", "IsMCPlay")
                If Not IsDBNull(isMC) Then 'convert bit to int
                    isMC = IIf(CBool(isMC), 1, 0)
                End If
                cmd = New SqlCommand("p_insertGame_Play", MyConnection)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@GameKey", gameKey)
                cmd.Parameters.AddWithValue("@PlayId", play_id)
                cmd.Parameters.AddWithValue("@Sequence", play_seq)
                cmd.Parameters.AddWithValue("@PlayType", play_type)
                cmd.Parameters.AddWithValue("@VideoType", play_video_type)
                cmd.Parameters.AddWithValue("@Down", down)
                cmd.Parameters.AddWithValue("@YardsToGo", togo)
                cmd.Parameters.AddWithValue("@YardLine", yard_line)
                cmd.Parameters.AddWithValue("@PlayDescription", play_desc)
                cmd.Parameters.AddWithValue("@ClockTime", play_clocktime)
                cmd.Parameters.AddWithValue("@Quarter", play_quarter)
                cmd.Parameters.AddWithValue("@PossessionTeam", play_pc_team)
                cmd.Parameters.AddWithValue("@PrePlayByPlay", play_pre_pbp)
                cmd.Parameters.AddWithValue("@TimeOfDay", play_tod)
                cmd.Parameters.AddWithValue("@MatchedWithImage", matched)
                cmd.Parameters.AddWithValue("@Index", playIndex)
                cmd.Parameters.AddWithValue("@IsMCPlay", isMC)
                cmd.ExecuteNonQuery()
            Next

            'Insert Game_Roster
            For x = 0 To dsPPState.Tables("Game_Roster").Rows.Count - 1
                row = dsPPState.Tables("Game_Roster").Rows(x)
                roster_club = GetColumnValue(dsPPState, row, "Game_Roster", "ClubCode")
                roster_uni = GetColumnValue(dsPPState, row, "Game_Roster", "UniformNumber")
                roster_gsis_id = GetColumnValue(dsPPState, row, "Game_Roster", "GSISPlayerId")
                roster_name = GetColumnValue(dsPPState, row, "Game_Roster", "Name")
                roster_pos = GetColumnValue(dsPPState, row, "Game_Roster", "Position")
                ' A missing or null Position stays DBNull, so DelimitedPos is sent as SQL NULL.
                roster_delimPos = GetColumnValue(dsPPState, row, "Game_Roster", "Position")

                ' DelimitedPos is derived from Position. Any "QB", in any case, wins outright, so
                ' "wr/qb" becomes "QB". Otherwise the text is cut before the first "/", then "\",
                ' then "-", tried in that order. For example, "LB/DE" gives "LB", "OLB-ILB" gives
                ' "OLB", and "A\B/C" gives "A\B" because the slash is checked first. A leading
                ' delimiter, as in "/DE", leaves an empty string.
                If IsDBNull(roster_delimPos) Then
                ElseIf InStr(roster_delimPos, "QB", CompareMethod.Text) <> 0 Then
                    roster_delimPos = "QB"
                Else
                    posdelimiterPos = InStr(roster_delimPos, "/", CompareMethod.Text)
                    If posdelimiterPos <> 0 Then
                        roster_delimPos = Microsoft.VisualBasic.Left(roster_delimPos, posdelimiterPos - 1)
                    Else
                        posdelimiterPos = InStr(roster_delimPos, "\", CompareMethod.Text)
                        If posdelimiterPos <> 0 Then
                            roster_delimPos = Microsoft.VisualBasic.Left(roster_delimPos, posdelimiterPos - 1)
                        Else
                            posdelimiterPos = InStr(roster_delimPos, "-", CompareMethod.Text)
                            If posdelimiterPos <> 0 Then
                                roster_delimPos = Microsoft.VisualBasic.Left(roster_delimPos, posdelimiterPos - 1)
                            Else
                                ' With no delimiter, the whole position is kept, converted to a
                                ' string.
                                roster_delimPos = CStr(roster_delimPos)
                            End If
                        End If
                    End If
                End If

                roster_status = GetColumnValue(dsPPState, row, "Game_Roster", "Status")

                ' Position is sent unchanged next to the derived DelimitedPos, so the database
                ' receives both forms.
                cmd = New SqlCommand("p_insertGame_Roster", MyConnection)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@GameKey", gameKey)
                cmd.Parameters.AddWithValue("@ClubCode", roster_club)
                cmd.Parameters.AddWithValue("@UniformNumber", roster_uni)
                cmd.Parameters.AddWithValue("@GSISPlayerId", roster_gsis_id)
                cmd.Parameters.AddWithValue("@Name", roster_name)
                cmd.Parameters.AddWithValue("@Position", roster_pos)
                cmd.Parameters.AddWithValue("@DelimitedPos", roster_delimPos)
                cmd.Parameters.AddWithValue("@Status", roster_status)
                cmd.ExecuteNonQuery()
            Next

            'Insert Game_Play_Player
            For x = 0 To dsPPState.Tables("Game_Play_Player").Rows.Count - 1
                row = dsPPState.Tables("Game_Play_Player").Rows(x)
                gplayer_playid = GetColumnValue(dsPPState, row, "Game_Play_Player", "PlayId")
                gplayer_club = GetColumnValue(dsPPState, row, "Game_Play_Player", "ClubCode")
                gplayer_insert_index = GetColumnValue(dsPPState, row, "Game_Play_Player", "InsertIndex")
                gplayer_uni = GetColumnValue(dsPPState, row, "Game_Play_Player", "UniformNumber")
                gplayer_player_id = GetColumnValue(dsPPState, row, "Game_Play_Player", "PlayerId")
                gplayer_userid = GetColumnValue(dsPPState, row, "Game_Play_Player", "UserId")
                gplayer_insert_date = GetColumnValue(dsPPState, row, "Game_Play_Player", "InsertDate")
                ' Null insert dates stay DBNull. Other values are sent as a datetime, as with GameDate.
                If Not IsDBNull(gplayer_insert_date) Then
                    gplayer_insert_date = CDate(gplayer_insert_date)
                End If
                cmd = New SqlCommand("p_insertGame_Play_Player", MyConnection)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@GameKey", gameKey)
                cmd.Parameters.AddWithValue("@PlayId", gplayer_playid)
                cmd.Parameters.AddWithValue("@ClubCode", gplayer_club)
                cmd.Parameters.AddWithValue("@InsertIndex", gplayer_insert_index)
                cmd.Parameters.AddWithValue("@UniformNumber", gplayer_uni)
                cmd.Parameters.AddWithValue("@PlayerId", gplayer_player_id)
                cmd.Parameters.AddWithValue("@UserId", gplayer_userid)
                cmd.Parameters.AddWithValue("@InsertDate", gplayer_insert_date)
                cmd.ExecuteNonQuery()
            Next
        Finally
            ' The connection is closed even when a procedure call or a missing table throws
            ' partway through; rows already inserted by then stay in place.
            MyConnection.Close()
        End Try

        ' An interactive run reports completion. A command-line run has no one to read a message,
        ' so it exits, and End stops the process immediately.
        If Not usingCommandParameters Then
            MsgBox("Done Importing Data!")
        Else
            Application.Exit()
            Me.Close()
            End
        End If

    End Sub

    ''' <summary>
    ''' Builds a SQL text literal rather than a parameter value. For a string column it returns the
    ''' value quoted with apostrophes doubled, so O'Brien becomes 'O''Brien'. Other columns return
    ''' the raw value, and an absent column or null cell returns the text null.
    ''' </summary>
    Function GetValue(ByVal ds As DataSet, ByVal objDataRow As DataRow, _
    ByVal tableName As String, ByVal ColumnName As String, _
    ByVal IsString As Boolean) As Object

        'Catches unexpected columns
        If doesColumnExist(ds, tableName, ColumnName) Then
            If IsDBNull(objDataRow(ColumnName)) = False Then

                If IsString Then

                    Return "'" + SqlizeString(CType(objDataRow(ColumnName), String)) + "'"

                Else

                    Return objDataRow(ColumnName)

                End If
            Else
                Return "null"
            End If
        Else
            Return "null"
        End If

    End Function

    ''' <summary>
    ''' Returns the cell's value, or DBNull.Value when the column is absent or the cell is null.
    ''' Because AndAlso short-circuits, the row indexer is never called for a missing column, which
    ''' would otherwise throw.
    ''' </summary>
    Private Function GetColumnValue(ByVal ds As DataSet, ByVal objDataRow As DataRow, _
    ByVal tableName As String, ByVal columnName As String) As Object
        If doesColumnExist(ds, tableName, columnName) AndAlso Not IsDBNull(objDataRow(columnName)) Then
            Return objDataRow(columnName)
        End If
        Return DBNull.Value
    End Function

    ''' <summary>
    ''' Returns the command without running it, so the caller executes it; the connection must
    ''' already be open.
    ''' </summary>
    Private Function NewOffsetCommand(ByVal connection As SqlConnection, ByVal gameKey As String, _
    ByVal endZone As String, ByVal offset As Object) As SqlCommand
        Dim cmd As New SqlCommand("p_insertOffset", connection)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.AddWithValue("@GameKey", gameKey)
        cmd.Parameters.AddWithValue("@EndZone", endZone)
        cmd.Parameters.AddWithValue("@Offset", offset)
        Return cmd
    End Function

    Function doesColumnExist(ByVal ds As DataSet, ByVal tableName As String, _
        ByVal columnName As String) As Boolean
        ' Columns.IndexOf returns -1 for an absent column name. An absent table makes Tables
        ' return Nothing, and this line throws.
        If ds.Tables(tableName).Columns.IndexOf(columnName) = -1 Then
            Return False
        Else
            Return True
        End If
    End Function

    Function SqlizeString(ByVal vString As String) As String
        ' Doubling each apostrophe lets the text sit inside a single-quoted SQL literal, as
        ' GetValue builds it.
        Return Replace(vString, "'", "''")
    End Function

    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles btnBrowse.Click
        Try
            ' The dialog starts from whatever path is already typed, and only an OK result
            ' overwrites the text box.
            With Me.OpenFileDialog1
                .FileName = Me.txtXMLPath.Text
                .Title = "Select the Player Participation XML file to Import"
                .Multiselect = False
                .Filter = "XML files (*.xml)|*.xml"
                If .ShowDialog(Me) = DialogResult.OK Then
                    Me.txtXMLPath.Text = .FileName
                End If
            End With
        Catch e2 As System.Exception
            MsgBox("Error opening Windows Folder Browser Dialog! Please enter path to XML file manually.", _
            MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles btnExit.Click
        ' Application.Exit only asks the message loop to stop; End then terminates the process at
        ' once.
        Application.Exit()
        End
    End Sub

    Private Sub ImportPPXML_Load(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles MyBase.Load
        Dim arguments As String()
        ' GetCommandLineArgs puts the program's own path at index 0, so six elements mean exactly
        ' five user arguments, in the order server, database, user, password, file path.
        arguments = Environment.GetCommandLineArgs

        If arguments.Length = 6 Then
            'using command parameters: DBserver, DBname, Uname, Upwd, XMLfilepath
            Me.txtDBServer.Text = arguments(1)
            Me.txtDBName.Text = arguments(2)
            Me.txtUName.Text = arguments(3)
            Me.txtUPwd.Text = arguments(4)
            Me.txtXMLPath.Text = arguments(5)
            ' The flag must be set before the call so the import ends the process instead of
            ' showing a message box; the import runs during Load, before the form is shown.
            usingCommandParameters = True
            Button1_Click(sender, e)
        End If

    End Sub

End Class
