' Logs AutoCAD activity to SQL tables as rows tied to a user ID and a drawing ID: command starts
' and outcomes, layout switches, system variable changes, and document create, activate and close
' events. startEventLogger must run first. It reads the config, opens the database, resolves or
' creates the user and drawing IDs and attaches the handlers; StopLogging detaches them again. A
' start event inserts a row and keeps it in pCurrentCommand under its name, and the matching end,
' cancel or fail event takes it out and updates that row's end time and status by its ID.
' pAcadDoc, pDWGUID and pUserGUID are shared state, so new rows follow whichever document was last
' activated or created.
Imports TORTERIO_SpatialClasses
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools

Public Class EventHandler
    ''' <summary>
    ''' Every entry passed to writeDBEntry, keyed by its row ID. CommFailedHandler checks this map
    ''' to choose between updating an existing row and inserting a new one.
    ''' </summary>
    Private pCommandList As Dictionary(Of Guid, RalriFen.SQL_DWGCommand) = New Dictionary(Of Guid, RalriFen.SQL_DWGCommand)
    Private pAcadDoc As Document
    Private pDWGUID As Guid
    Private pUserGUID As Guid

    ''' <summary>
    ''' Stays Nothing until startEventLogger gets a database from the config.
    ''' </summary>
    Dim pSQLDB As ISHSQLDB = Nothing
    ''' <summary>
    ''' These defaults are overwritten by the config values in startEventLogger, even when a value
    ''' there is empty.
    ''' </summary>
    Dim pCommandTableName As String = "T_Commands"
    Dim pDWGDataTableName As String = "T_Files"
    Dim pUserDataTableName As String = "T_Users"
    ''' <summary>
    ''' Rows that have started and have no outcome yet, keyed by command name. Lookups upper-case
    ''' the name. Dictionary.Add throws when the same key is still pending, and the handler's catch
    ''' then reports the error.
    ''' </summary>
    Private pCurrentCommand As Dictionary(Of String, RalriFen.SQL_DWGCommand) = New Dictionary(Of String, RalriFen.SQL_DWGCommand)
    Dim pHostName As String = Net.Dns.GetHostName()
    Dim pUserName As String = Environment.UserName

    ''' <summary>
    ''' These three strings are the row-type tags written with each entry. They separate system
    ''' variable rows, AutoCAD command rows and document rows.
    ''' </summary>
    Dim pSysVarChange As String = "SYSVARCHANGE"
    Dim pCADCommand As String = "CADCOMMAND"
    Dim pDocCommand As String = "DOCCOMMAND"

    Private pDWGData As RalriFen.SQL_DWGData
    Sub New()
    End Sub

    Public Sub startEventLogger()
        ' The ID of the last message is recorded here. Any message added during startup, including
        ' from readConfig, is then shown once at the end.
        Dim pStartMessage As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
        Try
            Dim configFilePath As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(My.Application.Info.DirectoryPath))
            ' readConfig returns nine values in a fixed order, or an empty list. With an empty
            ' list, configData(0) throws, and the catch below reports it as a start error.
            Dim configData As List(Of String) = readConfig(configFilePath & "\SQLLogConfig.txt")
            Dim SQLServerName As String = configData(0)
            Dim SQLDBName As String = configData(1)
            ' Index 6 is the database user and index 7 is its password. The table names come from
            ' indexes 2, 4 and 5, as read a few lines below.
            Dim dbUser As String = configData(6)
            Dim dbPw As String = configData(7)
            Dim integratedSecurity As Boolean = False
            ' readConfig always returns "TRUE" or "FALSE" at index 8. The count check keeps a
            ' shorter list from throwing here.
            If configData.Count >= 9 Then
                If configData(8).ToUpper = "TRUE" Then integratedSecurity = True
            End If

            pCommandTableName = configData(4)
            pDWGDataTableName = configData(2)
            pUserDataTableName = configData(5)

            pSQLDB = RalriFen.getSQLDB(SQLServerName, SQLDBName, dbUser, dbPw, integratedSecurity)
            If pSQLDB IsNot Nothing Then
                ' A blank command-table name leaves the logger idle: no handlers are attached and
                ' no IDs are resolved.
                If Not String.IsNullOrWhiteSpace(pCommandTableName) Then
                    ' This also sets pAcadDoc to the active document through removeAllHandlers
                    ' when none is set yet. The lookup below depends on that, so it must stay after
                    ' this call.
                    addHandlersToDoc()

                    ' A Guid compared with Nothing is Guid.Empty. That is the result when the
                    ' lookup finds no row, and it is replaced by a fresh ID. No file row is
                    ' inserted here.
                    pDWGUID = RalriFen.DWGUIDFromDB(pAcadDoc.Name, pSQLDB, pDWGDataTableName, "File_ID", "File_Name")
                    If pDWGUID = Nothing Then
                        pDWGUID = Guid.NewGuid()
                    End If

                    'Add current user information to DB
                    Dim hostName As String = Net.Dns.GetHostName()
                    Dim userName As String = Environment.UserName
                    ' The user row is matched on user name and device. An unknown pair gets a new
                    ' ID, and a row with the host's IP string is inserted at once.
                    pUserGUID = RalriFen.UserGUIDFromDB(userName, hostName, pSQLDB, pUserDataTableName, "USER_ID", "Device", "Username")
                    If pUserGUID = Nothing Then
                        pUserGUID = Guid.NewGuid()
                        Dim pCurrentUser As RalriFen.SQL_UserData = New RalriFen.SQL_UserData(pUserGUID, userName, hostName, RalriFen.getIPString(hostName))
                        RalriFen.insertSQLData(pSQLDB, New List(Of Object)(New Object() {pCurrentUser}), pUserDataTableName)
                    End If

                    ' The collected drawing data is kept in pDWGData. Only DocCreated inserts it
                    ' into the file table.
                    pDWGData = RalriFen.collectGeneralDWGData(pAcadDoc.Database, pDWGUID)

                End If
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error starting command logger. " & ex.Message, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
        ' Shows only the messages added since pStartMessage, and only if there are any.
        If pStartMessage < TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All) Then
            TORTERIOTools.TORTERIOMessaging.MessagesShow(pStartMessage, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
        End If
    End Sub

    ''' <summary>
    ''' Registered with CommandFlags.Session, so the command runs in the application context rather
    ''' than one document's. Running it again re-attaches the handlers, because addHandlersToDoc
    ''' removes them first.
    ''' </summary>
    <CommandMethod("TORTERIO_AcToolsTest", "TORTERIO_StartLogging", CommandFlags.Session)>
    Public Sub StartLogging()
        startEventLogger()
    End Sub

    <CommandMethod("TORTERIO_AcToolsTest", "TORTERIO_StopLogging", CommandFlags.Session)>
    Public Sub StopLogging()
        ' pAcadDoc is left set, so the handlers are removed from the document they were attached
        ' to, not from the one now active.
        removeAllHandlers()
    End Sub

    ''' <summary>
    ''' Document-level handlers are removed only from pAcadDoc, or from the current active document
    ''' when no document is set. Handlers attached to other documents stay attached.
    ''' </summary>
    Private Sub removeAllHandlers()
        Dim pDocMgr As DocumentCollection = Core.Application.DocumentManager

        ' Both removeAllHandlers and addHandlersToDoc use pAcadDoc, and they need a document to
        ' detach from and attach to.
        If pAcadDoc Is Nothing Then pAcadDoc = pDocMgr.MdiActiveDocument
        RemoveHandler pDocMgr.DocumentActivated, AddressOf DocActivated
        RemoveHandler pDocMgr.DocumentToBeDestroyed, AddressOf DocToBeDestroyed
        RemoveHandler pDocMgr.DocumentDestroyed, AddressOf DocDestroyed
        RemoveHandler pDocMgr.DocumentCreateStarted, AddressOf DocCreateStart
        RemoveHandler pDocMgr.DocumentCreated, AddressOf DocCreated

        RemoveHandler Core.Application.SystemVariableChanged, AddressOf SysVarChangedHandler

        RemoveHandler pAcadDoc.CommandWillStart, AddressOf CommStartedHandler
        RemoveHandler pAcadDoc.CommandCancelled, AddressOf CommCancelledHandler
        RemoveHandler pAcadDoc.CommandEnded, AddressOf CommEndedHandler
        RemoveHandler pAcadDoc.CommandFailed, AddressOf CommFailedHandler
        RemoveHandler pAcadDoc.UnknownCommand, AddressOf CommUnknownHandler
        RemoveHandler pAcadDoc.LayoutSwitching, AddressOf LayoutSwitching
        RemoveHandler pAcadDoc.LayoutSwitched, AddressOf LayoutSwitched
    End Sub

    Private Sub addHandlersToDoc()
        ' Removing before adding keeps a second call from subscribing each handler twice to the
        ' same document and to the application events.
        removeAllHandlers()

        Dim pDocMgr As DocumentCollection = Core.Application.DocumentManager

        AddHandler pDocMgr.DocumentActivated, AddressOf DocActivated
        AddHandler pDocMgr.DocumentToBeDestroyed, AddressOf DocToBeDestroyed
        AddHandler pDocMgr.DocumentDestroyed, AddressOf DocDestroyed
        AddHandler pDocMgr.DocumentCreateStarted, AddressOf DocCreateStart
        AddHandler pDocMgr.DocumentCreated, AddressOf DocCreated

        AddHandler pAcadDoc.CommandWillStart, AddressOf CommStartedHandler
        AddHandler pAcadDoc.CommandCancelled, AddressOf CommCancelledHandler
        AddHandler pAcadDoc.CommandEnded, AddressOf CommEndedHandler
        AddHandler pAcadDoc.CommandFailed, AddressOf CommFailedHandler
        AddHandler pAcadDoc.UnknownCommand, AddressOf CommUnknownHandler
        AddHandler pAcadDoc.LayoutSwitching, AddressOf LayoutSwitching
        AddHandler pAcadDoc.LayoutSwitched, AddressOf LayoutSwitched
        AddHandler Core.Application.SystemVariableChanged, AddressOf SysVarChangedHandler

    End Sub

    ''' <summary>
    ''' Switches pAcadDoc and the drawing ID to the activated document but does not move the command
    ''' handlers to it.
    ''' </summary>
    Private Sub DocActivated(ByVal sender As Object, ByVal e As DocumentCollectionEventArgs)
        Dim runningDocument As String
        Dim startTime As DateTime

        Try
            startTime = RalriFen.getCurrentTime()
            ' With no document in the event, the row below is still written, using the previous
            ' pDWGUID.
            If e.Document IsNot Nothing Then
                runningDocument = e.Document.Name
                pAcadDoc = e.Document
                pDWGUID = RalriFen.DWGUIDFromDB(runningDocument, pSQLDB, pDWGDataTableName, "File_ID", "File_Name")
                If pDWGUID = Nothing Then
                    pDWGUID = Guid.NewGuid()
                End If
            End If
            writeDBEntry(New RalriFen.SQL_DWGCommand(Guid.NewGuid(), pUserGUID, "DocumentActivated", startTime, Nothing, pDWGUID, "", "", "", pDocCommand), pCommandTableName)
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error writing DB entry. " & ex.Message, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try

    End Sub

    Private Sub DocToBeDestroyed(ByVal sender As Object, ByVal e As DocumentCollectionEventArgs)
        Dim runningDocument As String
        Dim startTime As DateTime

        Try
            startTime = RalriFen.getCurrentTime()

            ' Unlike the other document handlers, this one looks the drawing up by the result of
            ' getFileName. An ID that is not found is kept as Guid.Empty rather than replaced.
            runningDocument = getFileName(e.Document.Name, False)
            pDWGUID = RalriFen.DWGUIDFromDB(runningDocument, pSQLDB, pDWGDataTableName, "File_ID", "File_Name")

            writeDBEntry(New RalriFen.SQL_DWGCommand(Guid.NewGuid(), pUserGUID, "CLOSE", startTime, Nothing, pDWGUID, "", "", "", pDocCommand), pCommandTableName)

            ' Only drawings that have a name get all their entities logged.
            If e.Document.IsNamedDrawing Then
                Dim logger As RalriFen = New RalriFen
                logger.logAllEntities(e.Document.Name, pSQLDB)
            End If

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error writing DB entry. " & ex.Message, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
        ' Cleared whether or not logging succeeded. The next removeAllHandlers call then falls
        ' back to the active document.
        pAcadDoc = Nothing
    End Sub

    Private Sub DocDestroyed(ByVal sender As Object, ByVal e As DocumentDestroyedEventArgs)

    End Sub

    Private Sub DocCreateStart(ByVal sender As Object, ByVal e As DocumentCollectionEventArgs)
    End Sub

    ''' <summary>
    ''' Each new or opened document becomes pAcadDoc. Its command handlers are attached here, and
    ''' its file row is inserted only when the database does not know it yet.
    ''' </summary>
    Private Sub DocCreated(ByVal sender As Object, ByVal e As DocumentCollectionEventArgs)
        Dim runningDocument As String
        Dim startTime As DateTime

        Try
            startTime = RalriFen.getCurrentTime()

            runningDocument = e.Document.Name
            pAcadDoc = e.Document

            ' The handlers attach to e.Document, which is not yet the MDI active document; the
            ' data collected below refers to it too.
            addHandlersToDoc()

            pDWGUID = RalriFen.DWGUIDFromDB(runningDocument, pSQLDB, pDWGDataTableName, "File_ID", "File_Name")

            'in case file is already known to SQL DB, we don't add it again
            Dim newDWG As Boolean = False
            ' Guid.Empty means the file table has no row for this name. The drawing is then new to
            ' the database and gets a fresh ID.
            If pDWGUID = Nothing Then
                pDWGUID = Guid.NewGuid()
                newDWG = True
            End If

            'add new DWG entry to SQL DB for new drawings
            pDWGData = RalriFen.collectGeneralDWGData(pAcadDoc.Database, pDWGUID)
            If newDWG Then
                RalriFen.insertSQLData(pSQLDB, New List(Of Object)(New Object() {pDWGData}), pDWGDataTableName)
            End If

            ' The NEW row is written after the file row, so it refers to a drawing ID that already
            ' exists in the file table.
            writeDBEntry(New RalriFen.SQL_DWGCommand(Guid.NewGuid(), pUserGUID, "NEW", startTime, Nothing, pDWGUID, "", "", "", pDocCommand), pCommandTableName)
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error writing DB entry. " & ex.Message, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a command row with no end time or status. The row is closed later by the end, cancel
    ''' or fail handler, which finds it by the command name.
    ''' </summary>
    Private Sub CommStartedHandler(ByVal sender As Object, ByVal e As CommandEventArgs)
        Dim runningCommand As String
        Dim startTime As DateTime
        Dim layoutName As String

        Try
            startTime = RalriFen.getCurrentTime()
            runningCommand = e.GlobalCommandName
            layoutName = currentLayoutName()

            Dim pDWGCommand As RalriFen.SQL_DWGCommand = New RalriFen.SQL_DWGCommand(Guid.NewGuid(), pUserGUID, runningCommand, startTime, Nothing, pDWGUID, "", "", layoutName, pCADCommand)
            ' The entry is stored under the name as the event gives it, while the closing handlers
            ' look it up upper-cased. A command still pending under the same name makes Add throw,
            ' and no row is written.
            pCurrentCommand.Add(runningCommand, pDWGCommand)

            writeDBEntry(pDWGCommand, pCommandTableName)
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error writing DB entry. " & ex.Message, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Updates the row written at start instead of inserting a new one. A cancel with no pending
    ''' start entry inserts a whole CANCELLED row.
    ''' </summary>
    Private Sub CommCancelledHandler(ByVal sender As Object, ByVal e As CommandEventArgs)
        Dim runningCommand As String
        Dim endTime As DateTime

        Try
            endTime = RalriFen.getCurrentTime()
            runningCommand = e.GlobalCommandName
            Dim currentCommand As RalriFen.SQL_DWGCommand = Nothing
            ' Removing the entry here means a second cancel of the same name finds nothing. That
            ' second cancel then falls through to the complete CANCELLED insert below.
            If pCurrentCommand.ContainsKey(runningCommand.ToUpper()) Then
                currentCommand = pCurrentCommand(runningCommand.ToUpper)
                currentCommand.Command_End = endTime
                currentCommand.Command_EndStatus = "CANCELLED"
                pCurrentCommand.Remove(runningCommand.ToUpper())
            End If
            If currentCommand Is Nothing Then
                ' Start and end are both the cancel time, because no start was recorded for this
                ' command.
                writeDBEntry(New RalriFen.SQL_DWGCommand(Guid.NewGuid(), pUserGUID, runningCommand, endTime, endTime, pDWGUID, "CANCELLED", "", currentLayoutName(), pCADCommand), pCommandTableName)
                Return
            End If

            Dim changeValues As List(Of (String, Object)) = New List(Of (String, Object))
            changeValues.Add(New ValueTuple(Of String, Object)("Command_End", endTime))
            changeValues.Add(New ValueTuple(Of String, Object)("Command_EndStatus", "CANCELLED"))
            editEntry(pCommandTableName, currentCommand.ID, changeValues)
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error writing DB entry. " & ex.Message, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the pending row of the ended command with ENDED and the end time. No row is inserted
    ''' when nothing is pending.
    ''' </summary>
    Private Sub CommEndedHandler(ByVal sender As Object, ByVal e As CommandEventArgs)
        Dim runningCommand As String
        Dim endTime As DateTime

        Try
            endTime = RalriFen.getCurrentTime()
            runningCommand = e.GlobalCommandName

            ' Debug.Print writes to the debug output only in builds that define DEBUG.
            Debug.Print(e.GlobalCommandName)

            If pCurrentCommand Is Nothing Then
                Return
            End If

            Dim currentCommand As RalriFen.SQL_DWGCommand = Nothing
            If pCurrentCommand.ContainsKey(runningCommand.ToUpper()) Then
                currentCommand = pCurrentCommand(runningCommand.ToUpper)
                currentCommand.Command_End = endTime
                currentCommand.Command_EndStatus = "ENDED"
                pCurrentCommand.Remove(runningCommand.ToUpper())
            End If

            ' The pending entry is already removed above for every name. For the two TORTERIO
            ' commands the map entry is dropped and their row is not updated.
            Select Case e.GlobalCommandName
                Case "TORTERIO_STARTLOGGING"
                Case "TORTERIO_CLEAREVENTS"
                ' QSAVE gets the same update as Case Else. This case only names it separately.
                Case "QSAVE"
                    Dim changeValues As List(Of (String, Object)) = New List(Of (String, Object))
                    changeValues.Add(New ValueTuple(Of String, Object)("Command_End", endTime))
                    changeValues.Add(New ValueTuple(Of String, Object)("Command_EndStatus", "ENDED"))
                    editEntry(pCommandTableName, currentCommand.ID, changeValues)
                Case Else
                    Dim changeValues As List(Of (String, Object)) = New List(Of (String, Object))
                    changeValues.Add(New ValueTuple(Of String, Object)("Command_End", endTime))
                    changeValues.Add(New ValueTuple(Of String, Object)("Command_EndStatus", "ENDED"))
                    editEntry(pCommandTableName, currentCommand.ID, changeValues)
            End Select
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error writing DB entry. " & ex.Message, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
    End Sub

    Private Sub CommFailedHandler(ByVal sender As Object, ByVal e As CommandEventArgs)
        Dim runningCommand As String
        Dim endTime As DateTime

        Try
            endTime = RalriFen.getCurrentTime()
            runningCommand = e.GlobalCommandName

            Dim currentCommand As RalriFen.SQL_DWGCommand = Nothing
            If pCurrentCommand.ContainsKey(runningCommand.ToUpper()) Then
                currentCommand = pCurrentCommand(runningCommand.ToUpper)
                currentCommand.Command_End = endTime
                currentCommand.Command_EndStatus = "FAILED"
                pCurrentCommand.Remove(runningCommand.ToUpper())
            End If
            ' With no pending start, a complete FAILED entry is built. Its fresh ID is not in
            ' pCommandList, so the branch below inserts it.
            If currentCommand Is Nothing Then currentCommand = New RalriFen.SQL_DWGCommand(Guid.NewGuid(), pUserGUID, runningCommand, endTime, endTime, pDWGUID, "FAILED", "", currentLayoutName(), pCADCommand)

            ' A pending entry was recorded in pCommandList by writeDBEntry when its start row was
            ' written, so it takes the update branch. The ID is recorded even if that insert had
            ' failed.
            If Not pCommandList.ContainsKey(currentCommand.ID) Then
                writeDBEntry(currentCommand, pCommandTableName)
            Else
                Dim changeValues As List(Of (String, Object)) = New List(Of (String, Object))
                changeValues.Add(New ValueTuple(Of String, Object)("Command_End", endTime))
                changeValues.Add(New ValueTuple(Of String, Object)("Command_EndStatus", "FAILED"))
                editEntry(pCommandTableName, currentCommand.ID, changeValues)
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error writing DB entry. " & ex.Message, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
    End Sub

    Private Sub CommUnknownHandler(ByVal sender As Object, ByVal e As UnknownCommandEventArgs)
        Dim runningCommand As String
        Dim startTime As DateTime
        Dim layoutName As String

        Try
            startTime = RalriFen.getCurrentTime()
            runningCommand = e.GlobalCommandName

            layoutName = currentLayoutName()
            Dim pDWGCommand As RalriFen.SQL_DWGCommand = New RalriFen.SQL_DWGCommand(Guid.NewGuid(), pUserGUID, runningCommand, startTime, Nothing, pDWGUID, "", "", layoutName, "UNKNOWN")
            ' Stored under the upper-cased name with type UNKNOWN, replacing a pending entry of the
            ' same name. It stays pending until an end, cancel or fail event with the name removes it.
            pCurrentCommand(runningCommand.ToUpper) = pDWGCommand
            writeDBEntry(pDWGCommand, pCommandTableName)
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error writing DB entry. " & ex.Message, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one row per changed system variable, with the new value read back as text. No end
    ''' time is set, because the change has no duration.
    ''' </summary>
    Private Sub SysVarChangedHandler(ByVal sender As Object, ByVal e As SystemVariableChangedEventArgs)
        Dim runningCommand As String
        Dim startTime As DateTime
        Dim sysVarName As String

        Try
            startTime = RalriFen.getCurrentTime()
            runningCommand = e.Name
            sysVarName = e.Name

            Select Case sysVarName
                ' Changes to these two variables are deliberately not logged.
                Case "CLAYER", "*ERRNO"

                Case Else
                    Dim sysVarVal As String = ""
                    Try
                        ' If the variable cannot be read, the value stays empty and the row is
                        ' still written.
                        sysVarVal = Core.Application.GetSystemVariable(runningCommand).ToString
                    Catch ex As Exception

                    End Try
                    ' The value goes in the same argument position that the cancel and fail rows
                    ' use for their status.
                    writeDBEntry(New RalriFen.SQL_DWGCommand(Guid.NewGuid(), pUserGUID, runningCommand, startTime, Nothing, pDWGUID, sysVarVal, "", "", pSysVarChange), pCommandTableName)
            End Select
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error writing DB entry. " & ex.Message, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the LAYOUTCHANGE row opened by LayoutSwitching with ENDED and the switch time. The
    ''' new layout name is read here but not stored.
    ''' </summary>
    Private Sub LayoutSwitched(ByVal sender As Object, ByVal e As LayoutSwitchedEventArgs)
        Dim endTime As DateTime
        Dim layoutName As String

        Try
            endTime = RalriFen.getCurrentTime()
            layoutName = e.NewLayout

            Dim currentCommand As RalriFen.SQL_DWGCommand = Nothing
            If pCurrentCommand.ContainsKey("LAYOUTCHANGE") Then
                currentCommand = pCurrentCommand("LAYOUTCHANGE")
                currentCommand.Command_End = endTime
                currentCommand.Command_EndStatus = "ENDED"
                ' Removed by Command_Name upper-cased, which is the same key LayoutSwitching used
                ' when it stored the entry.
                pCurrentCommand.Remove(currentCommand.Command_Name.ToUpper)
            End If
            currentCommand.Command_End = endTime

            Dim changeValues As List(Of (String, Object)) = New List(Of (String, Object))
            changeValues.Add(New ValueTuple(Of String, Object)("Command_End", endTime))
            changeValues.Add(New ValueTuple(Of String, Object)("Command_EndStatus", "ENDED"))
            editEntry(pCommandTableName, currentCommand.ID, changeValues)

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error writing DB entry. " & ex.Message, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a LAYOUTCHANGE command row with the old layout name in the layout slot. LayoutSwitched
    ''' closes it through the fixed key.
    ''' </summary>
    Private Sub LayoutSwitching(ByVal sender As Object, ByVal e As LayoutSwitchingEventArgs)
        Dim startTime As DateTime
        Dim layoutName As String

        Try
            startTime = RalriFen.getCurrentTime()

            layoutName = e.NewLayout
            Dim oldLayout As String = e.OldLayout

            Dim pDWGCommand As RalriFen.SQL_DWGCommand = New RalriFen.SQL_DWGCommand(Guid.NewGuid(), pUserGUID, "LAYOUTCHANGE", startTime, Nothing, pDWGUID, "", "", oldLayout, pCADCommand)
            ' A switch that is still pending under this key makes Add throw. The catch reports it,
            ' and no second row is inserted.
            pCurrentCommand.Add(pDWGCommand.Command_Name.ToUpper, pDWGCommand)
            writeDBEntry(pDWGCommand, pCommandTableName)
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error writing DB entry. " & ex.Message, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' The single insert path for command rows. A Nothing entry is ignored, and the ID is recorded
    ''' in pCommandList before the insert is tried.
    ''' </summary>
    Private Sub writeDBEntry(Entry As RalriFen.SQL_DWGCommand, TableName As String)
        If Entry Is Nothing Then
            Return
        End If
        Try
            If Not pCommandList.ContainsKey(Entry.ID) Then
                pCommandList.Add(Entry.ID, Entry)
            End If

            RalriFen.insertSQLDWGCommand(pSQLDB, Entry, TableName)

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error writing DB entry. " & ex.Message, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
    End Sub

    Private Sub editEntry(ByVal TableName As String, ByVal RowID As Guid, ByVal newValues As List(Of (String, Object)))
        ' A blank table name skips the update without a message. writeDBEntry has no such check.
        If String.IsNullOrWhiteSpace(TableName) = True Then
            Return
        End If
        Try
            RalriFen.editDBEntry(pSQLDB, TableName, RowID, newValues)
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error writing DB entry. " & ex.Message, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the current layout name, or an empty string with a message when it cannot be read. A
    ''' read failure therefore never stops the row being written.
    ''' </summary>
    Private Function currentLayoutName() As String
        Dim layoutName As String = ""
        Try
            layoutName = LayoutManager.Current.CurrentLayout
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Could not read current layout name. " & ex.Message, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
        Return layoutName
    End Function

    ''' <summary>
    ''' Reads "KEY: value" lines. Keys are case-insensitive, unknown keys are ignored, and a
    ''' repeated key keeps its last value. Split cuts at the first colon only, so "PASSWORD: ab:cd"
    ''' yields "ab:cd". A known key with no colon throws on lineInfo(1), which leaves the list empty.
    ''' </summary>
    Friend Shared Function readConfig(ByVal FilePath As String) As List(Of String)
        Dim pStartMessage As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
        ' Stays empty when the file is missing or reading throws. Otherwise it ends up holding
        ' exactly nine strings.
        Dim result As New List(Of String)
        Try
            Dim SQLServerName As String = ""
            Dim SQLDBName As String = ""
            Dim SQLTableName As String = ""
            Dim SQLCommandTblName As String = ""
            Dim SQLUserTblName As String = ""
            Dim SQLElementTblName As String = ""
            Dim dbUserName As String = ""
            Dim dbPw As String = ""
            Dim integratedSecurity As String = "FALSE"
            If System.IO.File.Exists(FilePath) = True Then
                Dim configLines As String() = IO.File.ReadAllLines(FilePath)
                For Each pLine As String In configLines
                    ' Keys are compared untrimmed. A line like "ServerName : x" has the key
                    ' "SERVERNAME " and is ignored, while "ServerName: x" sets the server name to
                    ' "x".
                    Dim lineInfo As String() = Split(pLine, ":", 2)
                    ' A blank line splits into a single empty element. Its key matches no case, so
                    ' the line is skipped without error.
                    Select Case lineInfo(0).ToUpper
                        Case "SERVERNAME"
                            SQLServerName = lineInfo(1).Trim
                        Case "DBNAME"
                            SQLDBName = lineInfo(1).Trim
                        Case "DWGTABLE"
                            SQLTableName = lineInfo(1).Trim
                        Case "DWGELEMENTTABLE"
                            SQLElementTblName = lineInfo(1).Trim
                        Case "COMMANDTABLE"
                            SQLCommandTblName = lineInfo(1).Trim
                        Case "USERTABLE"
                            SQLUserTblName = lineInfo(1).Trim
                        Case "USERNAME"
                            dbUserName = lineInfo(1).Trim
                        Case "PASSWORD"
                            dbPw = lineInfo(1).Trim
                        Case "INTEGRATEDSECURITY"
                            If lineInfo(1).Trim.ToUpper = "TRUE" Then
                                integratedSecurity = "TRUE"
                            Else
                                integratedSecurity = "FALSE"
                            End If
                    End Select

                Next
                ' Callers rely on this order: 0 server, 1 database, 2 file table, 3 element table,
                ' 4 command table, 5 user table, 6 user, 7 password, 8 integrated security. Keys
                ' missing from the file leave empty strings, and integrated security defaults to
                ' "FALSE".
                result.Add(SQLServerName)
                result.Add(SQLDBName)
                result.Add(SQLTableName)
                result.Add(SQLElementTblName)
                result.Add(SQLCommandTblName)
                result.Add(SQLUserTblName)
                result.Add(dbUserName)
                result.Add(dbPw)
                result.Add(integratedSecurity)
                Dim hasError As Boolean = True
                For Each pLine As String In result
                    Continue For
                Next
                If hasError = False Then
                    result.Clear()
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error reading config file '" & FilePath & "'. ", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
            Else
                ' A missing file is reported through the messaging system and an empty list is
                ' returned.
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Config file '" & FilePath & "' does not exist.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error reading config file '" & FilePath & "'. " & ex.Message, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
        Return result
    End Function
End Class
