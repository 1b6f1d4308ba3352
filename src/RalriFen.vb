' Reads a drawing file from disk into a side database and writes its layers, its model space
' entities and its current paper space entities as rows into a SQL Server logging database.
' SQLCADLogging runs the whole process: it reads the config into the connection and table fields,
' finds or creates the file row and the user row, and turns each entity into an SQL_Element
' through collectEntityAsSQLElements and the per-type builders. It then deletes the file's old
' element rows and bulk inserts the new ones in chunks of pBulkInsertLimit. The builders share the
' transaction of the side database and the handle-to-ID cache pHandleGUIDDict, which links rows to
' element rows written by an earlier run. Shared helpers insert command rows, update rows by ID
' and zoom the active drawing to an entity found by its handle.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools
Imports TORTERIO_SpatialClasses
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Guid

''' <summary>
''' Instance fields hold the settings read by readConfig, the current ISHSQLDB and the handle cache,
''' so each instance keeps its own state. The Shared members read no instance field and get their
''' database and table names as parameters.
''' </summary>
Public Class RalriFen


    'Database Class:
    Dim pLogBlockSubElements As Boolean

    ''' <summary>
    ''' Table names used by the SQL statements and bulk inserts; readConfig replaces them from
    ''' DWGTABLE, DWGELEMENTTABLE, COMMANDTABLE and USERTABLE lines. They are joined into the SQL
    ''' text rather than passed as parameters, so they must be valid table names exactly as written.
    ''' </summary>
    Dim pDWGDataTableName As String = "T_Files"
    Dim pElementDataTableName As String = "T_Elements"
    Dim pCommandTableName As String = "T_Commands"
    Dim pUserDataTableName As String = "T_Users"
    Dim pTitleBlockList As New List(Of String)

    ''' <summary>
    ''' Connection defaults that readConfig overwrites from SERVERNAME, DBNAME, USERNAME, PASSWORD
    ''' and INTEGRATEDSECURITY lines; LoggingTest and getAllElementGUIDFromDB pass them to getSQLDB.
    ''' </summary>
    Dim pServer As String = "192.168.252.16\sql2019"
    Dim pDBName As String = "ISHCADLogging"
    Dim pUser As String = "sa"
    Dim pPWD As String = "<PASSWORD>"
    ''' <summary>
    ''' When True, getSQLDB builds an SSPI connection string and leaves the user name and password
    ''' out of it.
    ''' </summary>
    Dim pUseIntegratedSecurity As Boolean = False

    ''' <summary>
    ''' Largest number of rows sent in one BulkInsert call; for example, 120 rows go out as chunks
    ''' of 50, 50 and 20. It is Shared because the Shared insert helpers read it.
    ''' </summary>
    Private Shared pBulkInsertLimit As Integer = 50

    ''' <summary>
    ''' Set by LoggingTest and replaced by getAllElementGUIDFromDB with a fresh instance;
    ''' getBlRefElement uses it for its file lookup of external references.
    ''' </summary>
    Dim pSQLDB As ISHSQLDB

    ''' <summary>
    ''' Maps entity handles to element row IDs read for one file ID. ElementGUIDFromDB loads it when
    ''' it is empty and reuses it while it has entries, so the file ID of the load that filled it
    ''' decides which rows it holds.
    ''' </summary>
    Private pHandleGUIDDict As New Dictionary(Of Handle, Guid)

    ''' <summary>
    ''' Folder of this assembly, filled by ResolveEventHandler on its first call and reused
    ''' afterwards.
    ''' </summary>
    Private m_AssemblyPath As String

    ''' <summary>
    ''' Opens the data search window modelessly: Show returns at once, so the window stays open
    ''' after the command ends. The resolve handler stays attached, so assemblies the window loads
    ''' later can still be found next to this one.
    ''' </summary>
    <CommandMethod("TORTERIO_AcToolsTest", "TORTERIO_searchDatabase", CommandFlags.Modal + CommandFlags.Session)> Public Sub searchDatabase()

        ' Removing before adding keeps a single subscription when the command runs more than once;
        ' RemoveHandler on a handler that is not attached does nothing.
        RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveEventHandler
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveEventHandler
        Dim SearchForm As New F_DataSearch
        SearchForm.Show()

    End Sub
    Public Function ResolveEventHandler(ByVal sender As Object, ByVal args As ResolveEventArgs) As System.Reflection.Assembly

        'This handler is called only when the common language runtime tries to bind to the assembly and fails.

        'Retrieve the list of referenced assemblies in an array of AssemblyName.
        If m_AssemblyPath = String.Empty Then
            ' The folder is computed only while m_AssemblyPath is unset. In VB, Nothing =
            ' String.Empty is True, so the initial Nothing counts as empty.
            Dim ExecutingAssembly As System.Reflection.Assembly
            ExecutingAssembly = System.Reflection.Assembly.GetExecutingAssembly()
            Dim assemblyFolder As String = IO.Path.GetDirectoryName(ExecutingAssembly.Location)
            m_AssemblyPath = assemblyFolder
        End If


        ' IndexOf > 0 keeps the whole name when there is no comma (IndexOf returns -1), so a plain
        ' name like 'Some.Lib' is used as it stands.
        Dim rDLLName As String = If(args.Name.IndexOf(",") > 0, args.Name.Substring(0, args.Name.IndexOf(",")), args.Name)
        ' Only this one file name in this one folder is probed; no subfolders are searched.
        Dim rExpandedAssenbyPath As String = IO.Path.Combine(m_AssemblyPath, rDLLName) + ".dll"

        If IO.File.Exists(rExpandedAssenbyPath) Then
            Return System.Reflection.Assembly.LoadFile(rExpandedAssenbyPath)
        End If

        Return Nothing

    End Function

    ''' <summary>
    ''' Logs the drawing open in the active document. Only its file name is passed on, and
    ''' SQLCADLogging reads that file from disk again, so the log reflects the last saved state, not
    ''' edits that are not yet saved. Errors that escape reach the catch below and are shown as
    ''' messages.
    ''' </summary>
    <CommandMethod("TORTERIO_AcToolsTest", "TORTERIO_SQLLogCurrentDrawing", CommandFlags.Modal + CommandFlags.Session)> Public Sub LoggingTest()
        Try
            Dim DWGPath As String = Application.DocumentManager.MdiActiveDocument.Database.Filename

            ' Path.Combine with one argument returns it unchanged, and GetFullPath makes it
            ' absolute; SQLLogConfig.txt is looked up in that folder.
            Dim PathString As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(My.Application.Info.DirectoryPath))
            Dim ConfigFilePath As String = PathString + "\SQLLogConfig.txt"
            ' readConfig fills the server, database, user, password and table fields first, and
            ' only then are they handed to getSQLDB. A config that fails stops the run with a
            ' message.
            If readConfig(ConfigFilePath) Then
                Dim SQLDB As ISHSQLDB = getSQLDB(pServer, pDBName, pUser, pPWD, pUseIntegratedSecurity)
                ' Stored so getBlRefElement can reach the database for external references during
                ' the run.
                pSQLDB = SQLDB

                logAllEntities(DWGPath, SQLDB)

            Else
                MessageAdd2("Konfig Datei '" + ConfigFilePath + "' konnte nicht korrekt ausgelesen werden.")
            End If

        Catch ex As Exception
            MessageAdd2("Unbekannter Fehler aufgetreten: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the connection string and the ISHSQLDB wrapper from the given values. With integrated
    ''' security the string reads 'Server=S;Database=D;Integrated Security=SSPI;' for server S and
    ''' database D.
    ''' </summary>
    Friend Shared Function getSQLDB(ByVal Server As String, ByVal DBName As String, ByVal User As String, ByVal Pass As String, ByVal UseIntegratedSecurity As Boolean) As ISHSQLDB
        Dim ConnStr As String = ""
        If UseIntegratedSecurity Then
            ConnStr = "Server=" + Server + ";Database=" + DBName + ";Integrated Security=SSPI;"
        Else
            ' The %USER% and %PWD% markers stay in the text as written; the real user name and
            ' password go to the ISHSQLDB constructor as separate arguments.
            ConnStr = "Server=" + Server + ";" + "Database=" + DBName + ";" + "User Id=%USER%; Password=%PWD%"
        End If
        Dim SQLDB As New ISHSQLDB(ConnStr, User, Pass)
        Return SQLDB
    End Function

    ''' <summary>
    ''' Runs SQLCADLogging and returns False only when an exception escapes it. SQLCADLogging
    ''' catches and reports most of its own errors as messages, so True does not show that rows were
    ''' written.
    ''' </summary>
    Friend Function logAllEntities(ByVal FilePath As String, ByRef SQLDB As ISHSQLDB) As Boolean
        Dim success As Boolean = True

        Try

            SQLCADLogging(SQLDB, FilePath)

        Catch ex As Exception
            MessageAdd2("Unkown error: " + ex.Message)
            success = False
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Logs one drawing file: reads it into a side database, gathers rows for layers and entities,
    ''' and then replaces the file's element rows. The file row is looked up or written first, so
    ''' its ID can go into each element row, and the user row is looked up or written as well.
    ''' Messages raised during the run are shown together at the end.
    ''' </summary>
    Sub SQLCADLogging(ByRef ISHSQLDB As ISHSQLDB, ByVal DWGPath As String)

        ' Messages added after this ID belong to this run; the check at the end shows only those.
        Dim startMessageindex As Long = MessagesLastID()

        ' A side database with no document attached. The first argument, False, creates it without
        ' default objects because ReadDwgFile fills it; the second marks it as having no document.
        Dim DB As New Database(False, True)

        Dim TrAct As Transaction = Nothing
        Try
            ' OpenForReadAndAllShare reads the file while letting other processes keep it open for
            ' reading and writing; the empty string is the password argument for encrypted
            ' drawings.
            DB.ReadDwgFile(DWGPath, FileOpenMode.OpenForReadAndAllShare, True, "")
            ' One read transaction serves every builder. It is not committed, so changes made
            ' during the run, such as those in getVPortExtents, are dropped when it is disposed.
            TrAct = DB.TransactionManager.StartTransaction
            'Check config for SQL settings
            Dim PathString As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(My.Application.Info.DirectoryPath))
            Dim ConfigFilePath As String = PathString + "\SQLLogConfig.txt"
            ' The config is read again, so the table name fields used below hold the file's values
            ' even when this method is called without LoggingTest having run.
            If readConfig(ConfigFilePath) Then

                Dim BT As BlockTable = TrAct.GetObject(DB.BlockTableId, OpenMode.ForRead)
                Dim MS As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, DB)
                ' BlockTableRecord.PaperSpace names the paper space block of the active layout, so
                ' entities that sit on other layouts are not collected.
                Dim PS As BlockTableRecord = TrAct.GetObject(BT(BlockTableRecord.PaperSpace), OpenMode.ForRead)
                Dim dwgName As String = TORTERIOAcTools.getFileName(DB.Filename)

                Dim dwgFilePathParam As New SqlParameter("@dwgname", dwgName)
                Dim tabRes As DataTable = ISHSQLDB.RunQueryParam("SELECT File_ID FROM " + pDWGDataTableName + " WHERE File_Name = @dwgname", {dwgFilePathParam})

                'Write General DWG Data
                Dim DWGCADGuid As Guid = DWGUIDFromDB(dwgName, ISHSQLDB, pDWGDataTableName, "File_ID", "File_Name")
                ' An empty ID means no file row matches the name, so a new ID is made and the file
                ' row is written before any element row refers to it. An existing file row is
                ' reused without being updated. Matching uses only the File_Name column, so
                ' drawings with the same name in different folders share one file ID and one set
                ' of element rows.
                If DWGCADGuid = Guid.Empty Then
                    DWGCADGuid = Guid.NewGuid()
                    writeGeneralData(DB, ISHSQLDB, DWGCADGuid, pDWGDataTableName)
                End If

                ' The host name and login name identify the user row; the pair is matched against
                ' the Device and Username columns.
                Dim hostName As String = Net.Dns.GetHostName()
                Dim userName As String = Environment.UserName
                Dim userCADGuid As Guid = UserGUIDFromDB(userName, hostName, ISHSQLDB, pUserDataTableName, "USER_ID", "Device", "Username")
                ' A missing user row gets a new ID and is written once; later runs on the same
                ' host with the same login find it.
                If userCADGuid = Guid.Empty Then
                    userCADGuid = Guid.NewGuid()
                    writeUserData(ISHSQLDB, userCADGuid, pUserDataTableName)
                End If

                'Drawing Entities
                Dim elementListChunks As New List(Of Object)
                'Layerliste
                Dim LayerTable As LayerTable = TrAct.GetObject(DB.LayerTableId, OpenMode.ForRead)
                ' Each layer gives one row before any entity does: type 'LayerTableRecord', the
                ' layer name in the Layer column, its color index, default extents, the origin as
                ' position, and no handle or parent. These rows carry the file ID, so the delete
                ' before the insert removes them together with the entity rows.
                For Each LayerID As ObjectId In LayerTable
                    Dim Layer As LayerTableRecord = LayerID.GetObject(OpenMode.ForRead)
                    elementListChunks.Add(New SQL_Element(Guid.NewGuid(), DWGCADGuid, getCADTypeString(Layer), Layer.Name, Layer.Color.ColorIndex.ToString, Nothing, "", Point3d.Origin))
                Next


                'PS Viewports

                Dim viewports As New Dictionary(Of Handle, Point3dCollection)


                Dim TableDictionary As DBDictionary = TrAct.GetObject(DB.LayoutDictionaryId, OpenMode.ForRead)
                For Each DictionaryEntry As DBDictionaryEntry In TableDictionary
                    ' The Model layout is skipped by a case-insensitive key comparison, so only
                    ' paper space layouts are scanned for viewports.
                    If Not DictionaryEntry.Key.ToUpper = "MODEL" Then
                        Dim Layout As Layout = TrAct.GetObject(DictionaryEntry.Value, OpenMode.ForRead)
                        Dim VPIDs As ObjectIdCollection = Layout.GetViewports

                        'Get arbitrary viewport to get extents
                        If VPIDs.Count > 0 Then
                            Dim VP As Viewport = TrAct.GetObject(VPIDs.Item(0), OpenMode.ForRead)
                            Dim VPExtent As Extents3d = VP.GeometricExtents
                            For Each VPID In VPIDs
                                Dim CurveOnPS As Viewport = TrAct.GetObject(CType(VPID, ObjectId), OpenMode.ForRead)
                                viewports.Add(CurveOnPS.Handle, getVPortExtents(CurveOnPS))
                            Next
                        End If

                    End If
                Next


                ' New IDs are made for each run. They become the Parent_ID of entities handed in
                ' from model space or paper space, so those rows can be told apart; no row with
                ' either ID is written here.
                Dim ModelSpaceID As Guid = Guid.NewGuid()
                ' An error inside one entity is reported by collectEntityAsSQLElements, which
                ' keeps that entity's rows built before the error; the loop then goes on with the
                ' next entity.
                For Each objID In MS
                    Dim element As Entity = TrAct.GetObject(objID, OpenMode.ForRead)
                    elementListChunks.AddRange(collectEntityAsSQLElements(TrAct, element, DWGCADGuid, ModelSpaceID))
                Next
                Dim PaperSpaceID As Guid = Guid.NewGuid()
                'PaperSpace
                For Each objID In PS
                    Dim element As Entity = TrAct.GetObject(objID, OpenMode.ForRead)
                    elementListChunks.AddRange(collectEntityAsSQLElements(TrAct, element, DWGCADGuid, PaperSpaceID))
                Next



                ' Runs after collection and before the insert, and its errors skip the insert. The
                ' delete and the insert are separate statements, so an insert that fails after the
                ' delete leaves the file with few or no element rows until the next run.
                clearOldElementData(ISHSQLDB, DWGCADGuid)

                ' Chunked insert of all rows gathered above, in order: layers, then model space,
                ' then paper space, with each block reference followed by its sub-entities and
                ' attributes.
                insertSQLData(ISHSQLDB, elementListChunks, pElementDataTableName)

            Else
                MessageAdd2("Konfig Datei '" + ConfigFilePath + "' konnte nicht korrekt ausgelesen werden.")
            End If

        Catch ex As Exception
            MessageAdd2("Unbekannter Fehler: " + ex.Message)
        Finally
            ' Cleanup runs even after errors: the uncommitted transaction is disposed, which drops
            ' any changes, and then the side database is closed.
            If TrAct IsNot Nothing Then
                TrAct.Dispose()
                TrAct = Nothing
            End If
            DB.Dispose()
        End Try

        ' Messages are shown only when this run added some, starting after the ID noted at the
        ' start.
        If startMessageindex < MessagesLastID() Then
            MessagesShow(startMessageindex)
        End If


    End Sub
    ''' <summary>
    ''' Removes all element rows of this file so the following insert replaces them. Errors are
    ''' passed on, so the insert does not run.
    ''' </summary>
    Private Sub clearOldElementData(ByRef DB As ISHSQLDB, ByVal DWGUID As Guid)
        Try
            'clear old entries
            Dim fileTableSearchParam As New SqlParameter("@DWGUID", DWGUID)
            ' Only the file ID is a parameter; the table name comes from pElementDataTableName and
            ' is joined into the text.
            DB.RunQueryParam("DELETE FROM " + pElementDataTableName + " WHERE File_ID = @DWGUID", {fileTableSearchParam})

        Catch ex As Exception
            ' Throw without an argument rethrows with the original stack trace.
            Throw
        End Try

    End Sub
#Region "Get Entities as SQL Entries"
    ''' <summary>
    ''' Builds the rows for one entity: its own row from getSQLElement; then, for a block reference,
    ''' the rows of the entities in its definition when pLogBlockSubElements is set; then one row
    ''' per attribute reference. Definition and attribute rows take the block row's ID as Parent_ID.
    ''' An exception anywhere is reported with the file ID, and the rows built so far are returned.
    ''' </summary>
    Private Function collectEntityAsSQLElements(ByRef TrAct As Transaction, ByVal Entity As Entity, ByVal DWGUID As Guid, ByVal ParentGuid As Guid) As List(Of Object)
        Dim entityList As New List(Of Object)
        Try

            Dim entityType As Type = Entity.GetType

            ' The entity's own row comes first, so a block row precedes its children in the list
            ' and in the insert.
            Dim SQLElement As SQL_Element = getSQLElement(TrAct, Entity, DWGUID, ParentGuid)
            If Not SQLElement Is Nothing Then entityList.Add(SQLElement)

            ' The test compares exact runtime types, so types derived from BlockReference are not
            ' treated as blocks here and get only their own row.
            If entityType = GetType(BlockReference) Then
                Dim BL As BlockReference = Entity
                If pLogBlockSubElements Then
                    ' The definition is read through the reference's BlockTableRecord. Each
                    ' reference to the same definition walks and logs it again, and nested
                    ' references recurse one level for each level of nesting.
                    Dim BL_TblRec As BlockTableRecord = TrAct.GetObject(BL.BlockTableRecord, OpenMode.ForRead)

                    For Each subentID As ObjectId In BL_TblRec
                        Dim subent As Entity = TrAct.GetObject(subentID, OpenMode.ForRead)

                        Dim subentList As List(Of Object) = collectEntityAsSQLElements(TrAct, subent, DWGUID, SQLElement.ID)
                        entityList.AddRange(subentList)

                    Next

                End If
                ' Attributes are logged for each block reference whether or not
                ' pLogBlockSubElements is set. Each one gets the block row's ID as parent, or
                ' Guid.Empty when the block row could not be built.
                For Each attID As ObjectId In BL.AttributeCollection

                    Dim attData As AttributeReference = TrAct.GetObject(attID, OpenMode.ForRead)
                    Dim attRefElem As SQL_Element = getAttRefSQLElement(TrAct, attData, DWGUID, If(SQLElement Is Nothing, Guid.Empty, SQLElement.ID))
                    If Not attRefElem Is Nothing AndAlso Not SQLElement Is Nothing Then attRefElem.Parent_ID = SQLElement.ID
                    If Not attRefElem Is Nothing Then entityList.Add(attRefElem)
                Next

            End If
        Catch ex As Exception
            MessageAdd2("Error collecting drawing entities in DWGUID: " + DWGUID.ToString + ". " + ex.Message)
        End Try

        Return entityList
    End Function

    Private Function getElement(ByRef TrAct As Transaction, ByVal DBObj As DBObject, ByVal DWGUID As Guid) As SQL_Element
        Dim sqlElement As SQL_Element = Nothing

        Try

            If DBObj.GetType = GetType(DBText) Then
                Dim LayoutName As String = getLayoutName(TrAct, DBObj)
                Dim CircleEnt As Circle = DBObj

                Dim center As String = TrAct.GetObject(CircleEnt.BlockId, OpenMode.ForRead).Handle.ToString
            End If


        Catch ex As Exception
            MessageAdd2("SQL Insert Error: " + ex.Message)
        End Try

        Return sqlElement
    End Function
    ''' <summary>
    ''' Picks a builder by exact runtime type, so subclasses do not match the branch of their base
    ''' type. Example: an Arc or a Polyline2d matches none of the named types and falls through to
    ''' the generic row at the end, while a Polyline goes to getLineElement. Any error is reported
    ''' and gives Nothing, so the entity adds no row of its own.
    ''' </summary>
    Private Function getSQLElement(ByRef TrAct As Transaction, ByVal Entity As Entity, ByVal DWGUID As Guid, ByVal Parentguid As Guid) As SQL_Element

        Dim sqlElement As SQL_Element = Nothing
        Try
            Dim entityType As Type = Entity.GetType

            If entityType = GetType(MText) Then
                sqlElement = getTextElement(TrAct, Entity, DWGUID, Parentguid)
            ElseIf entityType = GetType(DBText) Then
                sqlElement = getTextElement(TrAct, Entity, DWGUID, Parentguid)
            ElseIf entityType = GetType(Circle) Then
                sqlElement = getCircleElement(TrAct, Entity, DWGUID, Parentguid)
            ElseIf entityType = GetType(BlockReference) Then
                sqlElement = getBlRefElement(TrAct, Entity, DWGUID, Parentguid)
            ElseIf entityType = GetType(BlockTableRecord) Then
                Debug.Print("")

            ElseIf entityType = GetType(Line) Then
                sqlElement = getLineElement(TrAct, Entity, DWGUID, Parentguid)
            ElseIf entityType = GetType(Curve) Then
                sqlElement = getLineElement(TrAct, Entity, DWGUID, Parentguid)
            ElseIf entityType = GetType(Polyline) Then
                sqlElement = getLineElement(TrAct, Entity, DWGUID, Parentguid)
            ElseIf entityType = GetType(DBPoint) Then
                sqlElement = getPointElement(TrAct, Entity, DWGUID, Parentguid)
            ElseIf entityType = GetType(Viewport) Then
                sqlElement = getVPElement(TrAct, Entity, DWGUID, Parentguid)
            ElseIf entityType = GetType(AttributeReference) Then
                ' Nothing converts to Guid.Empty for the parent ID, so attribute references
                ' reached through this path have no parent.
                sqlElement = getAttRefSQLElement(TrAct, Entity, DWGUID, Nothing)
            ElseIf entityType = GetType(AttributeDefinition) Then
                sqlElement = getAttDefSQLElement(TrAct, Entity, DWGUID)
            ElseIf entityType = GetType(Hatch) Then
            Else
                ' Hatch matches the empty branch above and adds no row. Each type not named above
                ' gets a generic row: the layout name, the owning block record's handle as
                ' Parent_Handle, extents when available, and their center as position. The
                ' Parentguid argument is not used here; Parent_ID comes from the handle cache
                ' instead.
                Dim LayoutName As String = getLayoutName(TrAct, Entity)
                Dim blockHandle As Handle = TrAct.GetObject(Entity.BlockId, OpenMode.ForRead).Handle
                Dim entExt As Extents3d = Nothing
                ' GeometricExtents throws for entities without extents. The empty catch keeps the
                ' default Extents3d, so the row is still built, with its bounds and center taken
                ' from that default.
                Try
                    entExt = Entity.GeometricExtents
                Catch ex As Exception

                End Try
                ' Parent_ID comes from the handle cache, that is, from element rows written by an
                ' earlier run of this drawing, not from rows built in this run.
                sqlElement = New SQL_Element(Guid.NewGuid(), DWGUID, getCADTypeString(Entity), Entity.Layer, Entity.ColorIndex.ToString, entExt, LayoutName, extentsCenter(entExt), Entity.Handle.ToString, blockHandle.ToString, "", "", 0.0, 0.0, 0.0, Entity.BlockName, "", "", ElementGUIDFromDB(blockHandle, DWGUID))
            End If
        Catch ex As Exception
            MessageAdd2("SQL Insert Error: " + ex.Message)
        End Try

        Return sqlElement
    End Function


    ''' <summary>
    ''' Writes the single file row for DWGUID through the chunked insert. The result is True in
    ''' every case, and failures appear only as messages, because collectGeneralDWGData and
    ''' bulkInsertLimited both catch their own errors.
    ''' </summary>
    Friend Shared Function writeGeneralData(ByVal DB As Database, ByRef SQLDB As ISHSQLDB, DWGUID As Guid, DWGTableName As String) As Boolean
        Dim success As Boolean = True

        Try
            Dim generalDWGData As SQL_DWGData = collectGeneralDWGData(DB, DWGUID)
            Dim elementList As New List(Of Object)
            elementList.Add(generalDWGData)
            bulkInsertLimited(SQLDB, DWGTableName, elementList, pBulkInsertLimit)

        Catch ex As Exception
            MessageAdd2("SQL Insert Error: " + ex.Message)
        End Try

        Return success
    End Function
    ''' <summary>
    ''' Writes one user row with the host name, its address list and the login name. As with
    ''' writeGeneralData, the result stays True and failures are reported as messages.
    ''' </summary>
    Friend Shared Function writeUserData(ByRef SQLDB As ISHSQLDB, UserGUID As Guid, UserTableName As String) As Boolean
        Dim success As Boolean = True

        Try
            Dim SQLUserData As SQL_UserData
            Dim hostName As String = Net.Dns.GetHostName()
            ' getIPString resolves the host through DNS; a lookup failure throws into the catch
            ' below, and no row is written.
            Dim hostIP As String = getIPString(hostName)
            Dim userName As String = Environment.UserName
            SQLUserData = New SQL_UserData(UserGUID, userName, hostName, hostIP)
            Dim elementList As New List(Of Object)
            elementList.Add(SQLUserData)
            bulkInsertLimited(SQLDB, UserTableName, elementList, pBulkInsertLimit)

        Catch ex As Exception
            MessageAdd2("SQL Insert Error: " + ex.Message)
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Sends Rows to SQLDB.BulkInsert in slices of at most maxConcurrentRows, in list order, and an
    ''' empty list sends nothing. An exception stops the loop and is reported here, not rethrown:
    ''' slices already sent stay in the table, and the rest are not sent.
    ''' </summary>
    Friend Shared Sub bulkInsertLimited(ByRef SQLDB As ISHSQLDB, ByVal Tablename As String, ByVal Rows As List(Of Object), ByVal maxConcurrentRows As Integer)
        Try
            If Rows.Count > 0 Then
                Dim currentIndex As Integer = 0
                Dim currentMaxLimit As Integer = maxConcurrentRows
                'Call bulk insert only with number of rows as limited by class (private reference variable)
                While Not currentIndex > Rows.Count - 1
                    'chunk length (to avoid index mismatch whith last (incomplete) row)
                    If currentIndex + currentMaxLimit > Rows.Count - 1 Then currentMaxLimit = Rows.Count - currentIndex
                    ' The last slice is shortened to the rows left. Example with 120 rows and a
                    ' limit of 50: the slices at index 0 and 50 take 50 rows each. At index 100,
                    ' 100 + 50 > 119, so the count becomes 120 - 100 = 20, and GetRange(100, 20)
                    ' ends exactly at the last row.
                    Dim currentChunk As List(Of Object) = Rows.GetRange(currentIndex, currentMaxLimit)
                    SQLDB.BulkInsert(Tablename, currentChunk)

                    'increase currentIndex by chunk length
                    currentIndex = currentIndex + currentMaxLimit
                End While

            End If


        Catch ex As Exception
            MessageAdd2("SQL Insert Error: " + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Gathers the values for the file row. Each field starts empty or zero before the Try, so if
    ''' one step throws, the values already read are kept, the rest stay empty or zero, and a row is
    ''' still returned after the error is reported.
    ''' </summary>
    Friend Shared Function collectGeneralDWGData(ByVal DB As Database, ByVal DWGUID As Guid) As SQL_DWGData
        Dim filename As String = ""
        Dim dwgName As String = ""
        Dim dwgPath As String = ""
        Dim hostName As String = ""
        Dim hostIP As String = ""
        Dim cadversion As String = ""
        Dim username As String = ""
        Dim FileSize As Double = 0.0
        Try
            filename = TORTERIOAcTools.getFileName(DB.Filename)
            dwgName = TORTERIOAcTools.getFileName(DB.Filename, True)
            ' The path is the folder of the database's file name joined with the name from
            ' getFileName(..., True), with both parts trimmed. The same path gives the file size
            ' here and the extension in SQL_DWGData.
            dwgPath = IO.Path.GetDirectoryName(DB.Filename).Trim + "\" + dwgName.Trim
            'FileSize
            Dim fi As New IO.FileInfo(dwgPath)
            ' FileInfo.Length is the size in bytes. It throws if no file exists at the built path,
            ' which leaves the host, address, version and user fields empty.
            FileSize = fi.Length
            hostName = Net.Dns.GetHostName()
            hostIP = getIPString(hostName)
            ' OriginalFileVersion is the DWG format version the file had when it was read; its
            ' enum name is stored.
            cadversion = DB.OriginalFileVersion.ToString
            username = Environment.UserName
        Catch ex As Exception
            MessageAdd2("Error collecting DWG data for DWGUID: " + DWGUID.ToString + ". " + ex.Message)
        End Try

        collectGeneralDWGData = New SQL_DWGData(DWGUID, filename, dwgPath, username, hostName, hostIP, FileSize, cadversion)
    End Function

    ''' <summary>
    ''' Builds a row for an attribute definition: the tag as attribute name, the default text,
    ''' height and rotation, the insertion position, the owning block's handle as Parent_Handle and,
    ''' as Parent_ID, the row ID cached for that handle. It has no geometry and default extents.
    ''' </summary>
    Private Function getAttDefSQLElement(ByRef TrAct As Transaction, ByVal DBObj As DBObject, ByVal DWGUID As Guid) As SQL_Element
        Dim sqlElement As SQL_Element = Nothing

        Try
            If DBObj.GetType = GetType(AttributeDefinition) Then
                Dim LayoutName As String = getLayoutName(TrAct, DBObj)

                Dim attDef As AttributeDefinition = DBObj

                Dim Block As DBObject = TrAct.GetObject(attDef.BlockId, OpenMode.ForRead)
                Dim blockname As String = ""
                If Block.GetType = GetType(BlockReference) Then
                    Dim BL As BlockReference = Block
                    blockname = BL.BlockName
                End If
                Dim blockHandle As String = Block.Handle.ToString
                Dim attName As String = attDef.Tag
                'Getting attachted text
                Dim attText As String = ""
                Dim attTextHeight As Double = 0.0
                attText = attDef.TextString
                attTextHeight = attDef.Height
                Dim extent As Extents3d = Nothing
                sqlElement = New SQL_Element(Guid.NewGuid(), DWGUID, getCADTypeString(DBObj), attDef.Layer, attDef.ColorIndex.ToString, extent, LayoutName, attDef.Position, attDef.Handle.ToString, blockHandle, attDef.TextStyleName, attText, attDef.Rotation, attTextHeight, 0.0, blockname, attName, "", ElementGUIDFromDB(Block.Handle, DWGUID))
            End If

        Catch ex As Exception
            MessageAdd2("SQL Insert Error: " + ex.Message)
        End Try

        Return sqlElement
    End Function
    ''' <summary>
    ''' Builds a row for an attribute reference from its owner's name and handle; tblkId becomes
    ''' Parent_ID. Multi-line attributes take their text and height from MTextAttribute, and
    ''' single-line ones from TextString and Height. The geometry holds one point at the attribute's
    ''' position, and the extents stay default.
    ''' </summary>
    Private Function getAttRefSQLElement(ByRef TrAct As Transaction, ByVal DBObj As DBObject, ByVal DWGUID As Guid, ByVal tblkId As Guid) As SQL_Element
        Dim sqlElement As SQL_Element = Nothing

        Try
            If DBObj.GetType = GetType(AttributeReference) Then
                Dim LayoutName As String = getLayoutName(TrAct, DBObj)

                Dim attRef As AttributeReference = DBObj

                ' The owner of an attribute reference is read through OwnerId, and both a block
                ' reference and a block table record owner supply a name.
                Dim Block As DBObject = TrAct.GetObject(attRef.OwnerId, OpenMode.ForRead)
                Dim blockname As String = ""
                If Block.GetType = GetType(BlockReference) Then
                    Dim BL As BlockReference = Block
                    blockname = BL.Name
                ElseIf Block.GetType = GetType(BlockTableRecord) Then
                    Dim BLTR As BlockTableRecord = Block
                    blockname = BLTR.Name
                End If
                Dim blockHandle As String = Block.Handle.ToString
                Dim attName As String = attRef.Tag
                'Getting attachted text
                Dim attText As String = ""
                Dim attTextHeight As Double = 0.0
                If attRef.IsMTextAttribute Then
                    attText = attRef.MTextAttribute.Text
                    attTextHeight = attRef.MTextAttribute.TextHeight
                Else
                    attText = attRef.TextString
                    attTextHeight = attRef.Height
                End If
                Dim extent As Extents3d = Nothing
                'Attribute Bound not available in API, must be approximated by orientation and diag?
                Dim refGeom As New Geo.TORTERIOSpatialGeom
                refGeom.SDO_gtype = 2001
                refGeom.ElemArray = {1, 1003, 1}
                refGeom.pnts = New List(Of Geo.SpatialPoint)
                refGeom.pnts.Add(New Geo.SpatialPoint(attRef.Position.X, attRef.Position.Y))


                sqlElement = New SQL_Element(Guid.NewGuid(), DWGUID, getCADTypeString(DBObj), attRef.Layer, attRef.ColorIndex.ToString, extent, LayoutName, attRef.Position, attRef.Handle.ToString, blockHandle, attRef.TextStyleName, attText, attRef.Rotation, attTextHeight, 0.0, blockname, attName, "", tblkId, refGeom)
            End If

        Catch ex As Exception
            MessageAdd2("SQL Insert Error: " + ex.Message)
        End Try

        Return sqlElement
    End Function

    ''' <summary>
    ''' Builds rows for single-line and multi-line text; other types give Nothing. Both carry style,
    ''' text, rotation, height, layer, color, extents and a one-point geometry, with an empty
    ''' Parent_Handle and the given ParentGuid. GeometricExtents is read without a catch of its own,
    ''' so text without extents is reported and gives no row.
    ''' </summary>
    Private Function getTextElement(ByRef TrAct As Transaction, ByVal DBObj As DBObject, ByVal DWGUID As Guid, ByVal ParentGuid As Guid) As SQL_Element
        Dim sqlElement As SQL_Element = Nothing

        Try
            If DBObj.GetType = GetType(DBText) Then
                Dim layoutName As String = getLayoutName(TrAct, DBObj)
                Dim textEnt As DBText = DBObj
                Dim textStyle As String = textEnt.TextStyleName
                ' Single-line text is trimmed before it is stored, and its Position becomes the
                ' row position.
                Dim textString As String = textEnt.TextString.Trim
                Dim textPos As Point3d = textEnt.Position
                Dim textH As Double = textEnt.Height
                Dim textRot As Double = textEnt.Rotation
                Dim textLay As String = textEnt.Layer.Trim
                Dim textCol As String = textEnt.ColorIndex.ToString
                Dim textExtent As Extents3d = textEnt.GeometricExtents

                Dim Block As DBObject = TrAct.GetObject(textEnt.BlockId, OpenMode.ForRead)
                Dim blockname As String = ""
                If Block.GetType = GetType(BlockReference) Then
                    Dim BL As BlockReference = Block
                    blockname = BL.BlockName
                End If
                Dim refGeom As New Geo.TORTERIOSpatialGeom
                refGeom.SDO_gtype = 2001
                refGeom.ElemArray = {1, 1003, 1}
                refGeom.pnts = New List(Of Geo.SpatialPoint)
                refGeom.pnts.Add(New Geo.SpatialPoint(textEnt.Position.X, textEnt.Position.Y))
                sqlElement = New SQL_Element(Guid.NewGuid(), DWGUID, getCADTypeString(DBObj), textLay, textCol, textExtent, layoutName, textPos, DBObj.Handle.ToString, "", textStyle, textString, textRot, textH, 0.0, blockname, "", "", ParentGuid, refGeom)
            ElseIf DBObj.GetType = GetType(MText) Then
                Dim layoutName As String = getLayoutName(TrAct, DBObj)
                Dim textEnt As MText = DBObj
                Dim textStyle As String = textEnt.TextStyleName
                ' MText.Text holds the text without formatting codes.
                Dim textString As String = textEnt.Text
                Dim textH As Double = textEnt.Height
                Dim textRot As Double = textEnt.Rotation
                Dim textLay As String = textEnt.Layer.Trim
                Dim textCol As String = textEnt.ColorIndex.ToString
                Dim textExtent As Extents3d = textEnt.GeometricExtents
                ' Center of the extents: for example, extents from (0,0,0) to (4,2,0) give
                ' (2,1,0). The geometry point still uses Location, the insertion point.
                Dim textCenterPoint As New Point3d((textExtent.MaxPoint.X + textExtent.MinPoint.X) / 2, (textExtent.MaxPoint.Y + textExtent.MinPoint.Y) / 2, (textExtent.MaxPoint.Z + textExtent.MinPoint.Z) / 2)

                Dim Block As DBObject = TrAct.GetObject(textEnt.BlockId, OpenMode.ForRead)
                Dim blockname As String = ""
                If Block.GetType = GetType(BlockReference) Then
                    Dim BL As BlockReference = Block
                    blockname = BL.BlockName
                End If

                Dim refGeom As New Geo.TORTERIOSpatialGeom
                refGeom.SDO_gtype = 2001
                refGeom.ElemArray = {1, 1003, 1}
                refGeom.pnts = New List(Of Geo.SpatialPoint)
                refGeom.pnts.Add(New Geo.SpatialPoint(textEnt.Location.X, textEnt.Location.Y))
                sqlElement = New SQL_Element(Guid.NewGuid(), DWGUID, getCADTypeString(DBObj), textLay, textCol, textExtent, layoutName, textCenterPoint, DBObj.Handle.ToString, "", textStyle, textString, textRot, textH, 0.0, blockname, "", "", ParentGuid, refGeom)

            End If

        Catch ex As Exception
            MessageAdd2("SQL Insert Error: " + ex.Message)
        End Try

        Return sqlElement
    End Function
    ''' <summary>
    ''' Builds a circle row with the center as position, the diameter in the Diameter column,
    ''' GeometricExtents as bounds and a geometry of three points on the circle.
    ''' </summary>
    Private Function getCircleElement(ByRef TrAct As Transaction, ByVal DBObj As DBObject, ByVal DWGUID As Guid, ByVal Parentguid As Guid) As SQL_Element
        Dim sqlElement As SQL_Element = Nothing
        Try
            If DBObj.GetType = GetType(Circle) Then
                Dim LayoutName As String = getLayoutName(TrAct, DBObj)

                Dim cir As Circle = DBObj

                Dim Block As DBObject = TrAct.GetObject(cir.BlockId, OpenMode.ForRead)
                Dim blockname As String = ""
                If Block.GetType = GetType(BlockReference) Then
                    Dim BL As BlockReference = Block
                    blockname = BL.BlockName
                End If

                Dim refGeom As New Geo.TORTERIOSpatialGeom
                refGeom.SDO_gtype = 2003
                refGeom.ElemArray = {1, 1003, 4}
                refGeom.pnts = New List(Of Geo.SpatialPoint)
                '1. Point
                Dim first As New Point2d(cir.Center.X - cir.Radius, cir.Center.Y)
                ' The three points are the leftmost, lowest and highest points of the circle.
                ' Example: center (10,5) with radius 2 gives (8,5), (10,3) and (10,7).
                Dim mid As New Point2d(cir.Center.X, cir.Center.Y - cir.Radius)
                Dim last As New Point2d(cir.Center.X, cir.Center.Y + cir.Radius)
                refGeom.pnts.Add(New Geo.SpatialPoint(first.X, first.Y))
                refGeom.pnts.Add(New Geo.SpatialPoint(mid.X, mid.Y))
                refGeom.pnts.Add(New Geo.SpatialPoint(last.X, last.Y))

                ' Among the builders, only circles fill the Diameter column; all the others pass
                ' 0.
                sqlElement = New SQL_Element(Guid.NewGuid(), DWGUID, getCADTypeString(DBObj), cir.Layer, cir.ColorIndex.ToString, cir.GeometricExtents, LayoutName, cir.Center, cir.Handle.ToString, "", "", "", 0.0, 0.0, cir.Diameter, blockname, "", "", Parentguid, refGeom)
            End If
        Catch ex As Exception
            MessageAdd2("SQL Insert Error: " + ex.Message)
        End Try
        Return sqlElement
    End Function
    ''' <summary>
    ''' Builds a block reference row: the block name, the insertion point as position, the extents
    ''' from getBlockRefExtents and one geometry point at the insertion point. ParentGuid becomes
    ''' Parent_ID, and Parent_Handle stays empty.
    ''' </summary>
    Private Function getBlRefElement(ByRef TrAct As Transaction, ByVal DBObj As DBObject, ByVal DWGUID As Guid, ByVal ParentGuid As Guid) As SQL_Element
        Dim sqlElement As SQL_Element = Nothing

        Try

            If DBObj.GetType = GetType(BlockReference) Then
                Dim LayoutName As String = getLayoutName(TrAct, DBObj)

                Dim BL As BlockReference = CType(DBObj, BlockReference)


                Dim Block As DBObject = TrAct.GetObject(BL.OwnerId, OpenMode.ForRead)

                Dim blockname As String = ""
                Dim blockOwnerPath As String = ""
                If Block.GetType = GetType(BlockReference) Then
                    'Block inserted in another block 'Block inside a block: Reference DWG knot possible if OwnerObject is of type BlockReference ('Nested blocks). Reference DWG determinable via BlockReference.BlockTableReference.XrefDatabase(False).Filename
                    Dim BLOwner As BlockReference = Block
                    blockname = BLOwner.BlockName
                ElseIf Block.GetType = GetType(BlockTableRecord) Then
                    'Block inserted in Modelspace or Paperspace
                    Dim BTR As BlockTableRecord = Block
                    blockname = BL.Name
                    blockOwnerPath = BTR.PathName
                    'check if xref
                    If BTR.IsFromExternalReference Then
                        blockname = BL.Name
                        blockOwnerPath = BTR.Database.Filename
                        Dim xrefDB As Database = BTR.GetXrefDatabase(True)
                        If Not xrefDB Is Nothing Then
                            blockOwnerPath = xrefDB.Filename
                        End If
                        DWGUIDFromDB(blockOwnerPath, pSQLDB, pDWGDataTableName, "File_ID", "File_Name")
                    Else
                        blockOwnerPath = BL.Database.Filename
                    End If


                End If
                Dim defminrefGeom As New Geo.TORTERIOSpatialGeom
                defminrefGeom.SDO_gtype = 2001
                defminrefGeom.ElemArray = {1, 1003, 1}
                defminrefGeom.pnts = New List(Of Geo.SpatialPoint)
                defminrefGeom.pnts.Add(New Geo.SpatialPoint(BL.Position.X, BL.Position.Y))

                'Center Point
                Dim blockExtentMin As Point3d = Point3d.Origin
                Dim blockExtentMax As Point3d = Point3d.Origin
                Dim blockExtent As Extents3d = Nothing
                ' When getBlockRefExtents returns False, the default extents remain, so the bounds
                ' come from the default Extents3d.
                If TORTERIOAcTools.getBlockRefExtents(TrAct, BL, True, blockExtentMin, blockExtentMax, True) Then
                    blockExtent = New Extents3d(blockExtentMin, blockExtentMax)
                End If
                sqlElement = New SQL_Element(Guid.NewGuid(), DWGUID, getCADTypeString(DBObj), BL.Layer, BL.ColorIndex.ToString, blockExtent, LayoutName, BL.Position, BL.Handle.ToString, "", "", "", 0.0, 0.0, 0.0, BL.Name, "", "", ParentGuid, defminrefGeom)

            End If


        Catch ex As Exception
            MessageAdd2("SQL Insert Error: " + ex.Message)
        End Try

        Return sqlElement
    End Function
    ''' <summary>
    ''' Builds a row for any curve: StartPoint is the position, the owning block record's handle is
    ''' Parent_Handle, and the geometry lists the points from CurveToPoints_SegArcsOnly. Input that
    ''' is not a Curve makes CType throw; the error is reported and Nothing is returned.
    ''' </summary>
    Private Function getLineElement(ByRef TrAct As Transaction, ByVal DBObj As DBObject, ByVal DWGUID As Guid, ByVal Parentguid As Guid) As SQL_Element
        Dim sqlElement As SQL_Element = Nothing
        Try
            Dim LineEnt As Curve = CType(DBObj, Curve)
            If Not LineEnt Is Nothing Then
                Dim LayoutName As String = getLayoutName(TrAct, DBObj)

                Dim BlTab As DBObject = TrAct.GetObject(LineEnt.BlockId, OpenMode.ForRead)
                Dim blockname As String = ""
                If BlTab.GetType = GetType(BlockReference) Then
                    Dim BL As BlockReference = BlTab
                    blockname = BL.BlockName
                End If
                Dim blockHandle As String = BlTab.Handle.ToString
                Dim refGeom As New Geo.TORTERIOSpatialGeom
                refGeom.SDO_gtype = 2002
                refGeom.ElemArray = {1, 2, 1}
                refGeom.pnts = New List(Of Geo.SpatialPoint)
                Dim curveVerts As Point3dCollection = TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(LineEnt, 0.1, 0.1)
                ' A Nothing result leaves the geometry without points, but the row is still built.
                If Not curveVerts Is Nothing Then
                    For Each vert As Point3d In curveVerts
                        refGeom.pnts.Add(New Geo.SpatialPoint(vert.X, vert.Y))
                    Next
                End If
                sqlElement = New SQL_Element(Guid.NewGuid(), DWGUID, getCADTypeString(DBObj), LineEnt.Layer, LineEnt.ColorIndex.ToString, LineEnt.GeometricExtents, LayoutName, LineEnt.StartPoint, LineEnt.Handle.ToString, blockHandle, "", "", 0.0, 0.0, 0.0, blockname, "", "", Parentguid, refGeom)
            End If

        Catch ex As Exception
            MessageAdd2("SQL Insert Error: " + ex.Message)
        End Try

        Return sqlElement
    End Function
    ''' <summary>
    ''' Builds a point row; the DBPoint's Position serves as both the row position and the single
    ''' geometry point.
    ''' </summary>
    Private Function getPointElement(ByRef TrAct As Transaction, ByVal DBObj As DBObject, ByVal DWGUID As Guid, ByVal Parentguid As Guid) As SQL_Element
        Dim sqlElement As SQL_Element = Nothing

        Try

            If DBObj.GetType = GetType(DBPoint) Then
                Dim LayoutName As String = getLayoutName(TrAct, DBObj)

                Dim BL As DBPoint = CType(DBObj, DBPoint)


                Dim Block As DBObject = TrAct.GetObject(BL.BlockId, OpenMode.ForRead)
                Dim blockname As String = ""
                If Block.GetType = GetType(BlockReference) Then
                    Dim BLEnt As BlockReference = Block
                    blockname = BLEnt.BlockName
                End If
                Dim defminrefGeom As New Geo.TORTERIOSpatialGeom
                defminrefGeom.SDO_gtype = 2001
                defminrefGeom.ElemArray = {1, 1003, 1}
                defminrefGeom.pnts = New List(Of Geo.SpatialPoint)
                defminrefGeom.pnts.Add(New Geo.SpatialPoint(BL.Position.X, BL.Position.Y))
                sqlElement = New SQL_Element(Guid.NewGuid(), DWGUID, getCADTypeString(DBObj), BL.Layer, BL.ColorIndex.ToString, BL.GeometricExtents, LayoutName, BL.Position, BL.Handle.ToString, "", "", "", 0.0, 0.0, 0.0, blockname, "", "", Parentguid, defminrefGeom)

            End If


        Catch ex As Exception
            MessageAdd2("SQL Insert Error: " + ex.Message)
        End Try

        Return sqlElement
    End Function
    ''' <summary>
    ''' Builds a viewport row centered on its extents. When GeometricExtents throws, the default
    ''' extents and their center are used instead.
    ''' </summary>
    Private Function getVPElement(ByRef TrAct As Transaction, ByVal DBObj As DBObject, ByVal DWGUID As Guid, ByVal Parentguid As Guid) As SQL_Element
        Dim sqlElement As SQL_Element = Nothing
        Try
            If DBObj.GetType = GetType(Viewport) Then
                Dim LayoutName As String = getLayoutName(TrAct, DBObj)

                Dim VP As Viewport = DBObj
                Dim BlockId As Handle = TrAct.GetObject(VP.BlockId, OpenMode.ForRead).Handle
                Dim vpGeoExt As Extents3d = Nothing
                Try
                    vpGeoExt = VP.GeometricExtents
                Catch ex As Exception

                End Try
                Dim centerPt As Point3d = extentsCenter(vpGeoExt)
                Dim refGeom As New Geo.TORTERIOSpatialGeom
                refGeom.SDO_gtype = 2001
                refGeom.ElemArray = {1, 1003, 1}
                refGeom.pnts = New List(Of Geo.SpatialPoint)
                refGeom.pnts.Add(New Geo.SpatialPoint(centerPt.X, centerPt.Y))


                sqlElement = New SQL_Element(Guid.NewGuid(), DWGUID, getCADTypeString(DBObj), VP.Layer, VP.ColorIndex.ToString, vpGeoExt, LayoutName, centerPt, VP.Handle.ToString, "", "", "", 0.0, 0.0, 0.0, VP.BlockName, "", "", Parentguid, refGeom)
            End If
        Catch ex As Exception
            MessageAdd2("SQL Insert Error: " + ex.Message)
        End Try
        Return sqlElement
    End Function
    Private Function getHatchElement(ByRef TrAct As Transaction, ByVal DBObj As DBObject, ByVal DWGUID As Guid, ByVal Parentguid As Guid) As SQL_Element
        Dim sqlElement As SQL_Element = Nothing
        Try
            If DBObj.GetType = GetType(Hatch) Then
                Dim LayoutName As String = getLayoutName(TrAct, DBObj)
                Dim hatchEnt As Hatch = DBObj

                Dim Block As DBObject = TrAct.GetObject(hatchEnt.BlockId, OpenMode.ForRead)
                Dim blockname As String = ""
                If Block.GetType = GetType(BlockReference) Then
                    Dim BLEnt As BlockReference = Block
                    blockname = BLEnt.BlockName
                End If
                Dim defminrefGeom As New Geo.TORTERIOSpatialGeom
                defminrefGeom.SDO_gtype = 2001
                defminrefGeom.ElemArray = {1, 1003, 1}
                defminrefGeom.pnts = New List(Of Geo.SpatialPoint)
                defminrefGeom.pnts.Add(New Geo.SpatialPoint(hatchEnt.Origin.X, hatchEnt.Origin.Y))
                sqlElement = New SQL_Element(Guid.NewGuid(), DWGUID, getCADTypeString(DBObj), hatchEnt.Layer, hatchEnt.ColorIndex.ToString, hatchEnt.GeometricExtents, LayoutName, New Point3d(hatchEnt.Origin.X, hatchEnt.Origin.Y, hatchEnt.Elevation), hatchEnt.Handle.ToString, "", "", "", 0.0, 0.0, 0.0, blockname, "", "", Parentguid, defminrefGeom)
            End If
        Catch ex As Exception
            MessageAdd2("SQL Insert Error: " + ex.Message)
        End Try
        Return sqlElement
    End Function


    'Lese Drawing Info
    Private Function getListOfBlRefAttr(ByVal BlRef As BlockReference) As Dictionary(Of String, String)

        Dim atts As New Dictionary(Of String, String)
        If Not BlRef Is Nothing Then
            Try

                Dim attColl As AttributeCollection = BlRef.AttributeCollection

                'Durchlaufe alle Attribute:
                'ATTRIBUTENAME - ATTRIBUTEINHALT ALS KEY-VALUE-PAIR IN DICTIONARY
                For Each obj As AttributeReference In attColl

                    'Liese Attributsname aus referenziertem Blockdefinitionsobjekt
                    Dim key As String = obj.Tag

                    'Liese Attributsinhalt. Cave MText bzw. Multilines Attributsinhalte erfordern explizites Abfangen
                    Dim Value As String = ""
                    If obj.IsMTextAttribute Then
                        Value = obj.MTextAttribute.Text
                    Else
                        Value = obj.TextString
                    End If

                    'Wenn key nocht nicht existiert, so füge sie dem Dictionary hinzu
                    If Not atts.ContainsKey(key) Then
                        atts.Add(key, Value)
                    End If


                Next

            Catch ex As Exception
                MessageAdd2("Error collecting block attributes for '" + BlRef.Name + "'." + ex.Message)
            End Try
        End If

        Return atts

    End Function

    ''' <summary>
    ''' Finds the layout an object sits on by following OwnerId up to the first BlockTableRecord.
    ''' Example: an attribute reference is owned by its block reference, which is owned by the model
    ''' space record; that record is a layout block, so the Model layout's name is returned. An
    ''' entity inside a block definition ends at a record that is not a layout and gets an empty
    ''' name. After 1000 steps the search stops and returns an empty name.
    ''' </summary>
    Private Function getLayoutName(ByRef TrAct As Transaction, ByVal DBObj As DBObject) As String
        Dim laname As String = ""
        Try
            Dim blkTblRec As DBObject = TrAct.GetObject(DBObj.OwnerId, OpenMode.ForRead)

            Dim maxLoops As Integer = 1000
            Dim curLoop As Integer = 0
            Dim loopOK As Boolean = True

            ' This is an exact type test, and each step opens the next owner in the same
            ' transaction.
            While Not blkTblRec.GetType = GetType(BlockTableRecord)
                curLoop += 1
                blkTblRec = TrAct.GetObject(blkTblRec.OwnerId, OpenMode.ForRead)
                If curLoop >= maxLoops Then
                    loopOK = False
                    Exit While
                End If
            End While


            If loopOK Then
                If blkTblRec.GetType = GetType(BlockTableRecord) Then
                    Dim test As BlockTableRecord = blkTblRec
                    If test.IsLayout Then
                        Dim lay As Layout = TrAct.GetObject(test.LayoutId, OpenMode.ForRead)
                        laname = lay.LayoutName
                    End If
                End If
            End If


        Catch ex As System.Exception
            MessageAdd2("Error reading layout name: " + ex.Message)
        End Try
        Return laname
    End Function

    ''' <summary>
    ''' Computes the model space rectangle that a paper space viewport shows and returns it as a
    ''' closed ring of five points: min, upper left, max, lower right, min. Opening for write and
    ''' clearing UcsPerViewport happen inside the caller's uncommitted transaction, so nothing is
    ''' saved. On error, the points added so far are returned.
    ''' </summary>
    Private Function getVPortExtents(ByVal VPort As Viewport) As Point3dCollection
        Dim PointCollection As New Point3dCollection

        Try
            'Upgrade Viewport Open
            VPort.UpgradeOpen()
            VPort.UcsPerViewport = False
            Dim VPCenter As Point3d = New Point3d(VPort.ViewCenter.X, VPort.ViewCenter.Y, 0)
            ' The shown width follows the viewport's aspect ratio. Example: a viewport 200 wide
            ' and 100 high on paper, with ViewHeight 50, shows 200 * 50 / 100 = 100 units across;
            ' around view center (10,20) the corners are (-40,-5) and (60,45).
            Dim viewWidth As Double = VPort.Width * (VPort.ViewHeight / VPort.Height)
            Dim min As Point3d = New Point3d(VPCenter.X - viewWidth / 2, VPCenter.Y - VPort.ViewHeight / 2, 0)
            Dim max As Point3d = New Point3d(VPCenter.X + viewWidth / 2, VPCenter.Y + VPort.ViewHeight / 2, 0)
            Dim upperLeft As Point3d = New Point3d(VPCenter.X - viewWidth / 2, VPCenter.Y + VPort.ViewHeight / 2, 0)
            Dim lowerRight As Point3d = New Point3d(VPCenter.X + viewWidth / 2, VPCenter.Y - VPort.ViewHeight / 2, 0)



            PointCollection.Add(min)
            PointCollection.Add(upperLeft)
            PointCollection.Add(max)
            PointCollection.Add(lowerRight)
            PointCollection.Add(min)  'IMPORTANT: ATTACH THE FIRST POINT TO THE POINTCOLLECTION AGAIN IN ORDER TO CLOSE THE SHAPE!!!


        Catch ex As System.Exception
            MessageAdd2("Error collecting viewport extents for : " + VPort.BlockName.ToString + ". " + ex.Message)
        End Try

        Return PointCollection
    End Function
    Private Function objectInViewport(ByVal Entity As Entity, ByVal ViewPorts As Dictionary(Of Handle, Point3dCollection)) As Boolean
        Dim inViewport As Boolean = False

        Return inViewport
    End Function

    ''' <summary>
    ''' Returns the IDCol value of the first row whose NameCol equals the name from getFileName, or
    ''' Guid.Empty when there is none or the lookup fails. Only the name is a parameter; table and
    ''' column names are joined into the text. The query has no ORDER BY, so when several rows
    ''' match, the server decides which comes first.
    ''' </summary>
    Friend Shared Function DWGUIDFromDB(ByVal FileName As String, ByVal SQLDB As ISHSQLDB, ByVal TableName As String, Optional ByVal IDCol As String = "File_ID", Optional ByVal NameCol As String = "File_Name") As Guid
        Dim CADFileGuid As Guid = Guid.Empty
        Try
            Dim filenamewithoutextension As String = TORTERIOAcTools.getFileName(FileName)
            Dim dwgFileNameKeyParam As New SqlParameter("@dwgname", filenamewithoutextension)
            Dim resultTable As DataTable = SQLDB.RunQueryParam("SELECT " + IDCol + " FROM " + TableName + " WHERE " + NameCol + " = @dwgname", {dwgFileNameKeyParam})
            If Not resultTable Is Nothing Then
                If resultTable.Rows.Count > 0 Then
                    If Not resultTable.Rows(0).ItemArray.Length = 0 Then
                        Dim dbguid As Object = resultTable.Rows(0).ItemArray(0)
                        ' The Object to Guid conversion works for a uniqueidentifier value. A NULL
                        ' or any other column type makes it throw, which is reported and leaves
                        ' Guid.Empty.
                        CADFileGuid = dbguid
                    End If
                End If
            End If
        Catch ex As Exception
            MessageAdd2("Error retrieving DWG GUID: " + ex.Message)
        End Try
        Return CADFileGuid
    End Function

    ''' <summary>
    ''' Same lookup as DWGUIDFromDB, but matching both the user name and the device name, each
    ''' passed as a parameter.
    ''' </summary>
    Friend Shared Function UserGUIDFromDB(ByVal Username As String, ByVal Devicename As String, ByVal SQLDB As ISHSQLDB, ByVal TableName As String, Optional ByVal IDCol As String = "USER_ID", Optional ByVal DeviceCol As String = "Device", Optional ByVal NameCol As String = "Username") As Guid
        Dim CADUserGuid As Guid = Guid.Empty
        Try
            Dim ParamArr(1) As SqlParameter
            ParamArr(0) = New SqlParameter("@device", Devicename)
            ParamArr(1) = New SqlParameter("@user", Username)
            Dim resultTable As DataTable = SQLDB.RunQueryParam("SELECT " + IDCol + " FROM " + TableName + " WHERE " + NameCol + " = @user AND " + DeviceCol + " = @device", ParamArr)
            If Not resultTable Is Nothing Then
                If resultTable.Rows.Count > 0 Then
                    If Not resultTable.Rows(0).ItemArray.Length = 0 Then
                        Dim dbguid As Object = resultTable.Rows(0).ItemArray(0)
                        CADUserGuid = dbguid
                    End If
                End If
            End If
        Catch ex As Exception
            MessageAdd2("Error retrieving DWG GUID: " + ex.Message)
        End Try
        Return CADUserGuid
    End Function
    ''' <summary>
    ''' Reads Handle and ID of every element row of the drawing; handles repeat between drawings,
    ''' so other drawings' rows are left out. Any error ends the load and returns what was read so
    ''' far. It opens its own ISHSQLDB from the current settings and
    ''' replaces pSQLDB.
    ''' </summary>
    Private Function getAllElementGUIDFromDB(ByVal DWGUID As Guid) As Dictionary(Of Handle, Guid)
        Dim handleGUIDDict As New Dictionary(Of Handle, Guid)
        Dim currentDB As ISHSQLDB = getSQLDB(pServer, pDBName, pUser, pPWD, pUseIntegratedSecurity)
        pSQLDB = currentDB
        Try
            If Not pSQLDB Is Nothing Then

                Dim resultTable As DataTable = pSQLDB.RunQueryParam("SELECT ID, Handle FROM " + pElementDataTableName + " WHERE File_ID = @DWGUID", {New SqlParameter("@DWGUID", DWGUID)})
                If Not resultTable Is Nothing Then
                    If resultTable.Rows.Count > 0 Then
                        If Not resultTable.Rows(0).ItemArray.Length = 0 Then
                            For Each row As DataRow In resultTable.Rows
                                If Not row.ItemArray(1) Is String.Empty Then
                                    ' Handles are stored as hex text and parsed with the &H
                                    ' prefix, so '1A3' becomes 419; a value wider than 32 bits
                                    ' makes CInt throw.
                                    Dim elemHandle As New Handle(CInt("&H" + row.ItemArray(1).ToString))
                                    Dim dbguid As Guid = row.ItemArray(0)

                                    ' When one file has duplicate handles, the first row read
                                    ' wins.
                                    If Not handleGUIDDict.ContainsKey(elemHandle) Then
                                        handleGUIDDict.Add(elemHandle, dbguid)
                                    End If
                                End If
                            Next

                        End If
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        Return handleGUIDDict
    End Function
    ''' <summary>
    ''' Returns the cached row ID for a handle, or Guid.Empty (Nothing) when the handle is unknown.
    ''' If the load finds no rows, the cache stays empty and the next call queries the database
    ''' again.
    ''' </summary>
    Private Function ElementGUIDFromDB(ByVal ElementHandle As Handle, ByVal DWGUID As Guid) As Guid
        Dim elemGuid As Guid = Nothing
        Try
            If pHandleGUIDDict.Count < 1 Then
                pHandleGUIDDict = getAllElementGUIDFromDB(DWGUID)
            End If
            'get data from DB for all elements at once. Dictionary storage for security
            If pHandleGUIDDict.ContainsKey(ElementHandle) Then
                elemGuid = pHandleGUIDDict.Item(ElementHandle)
            End If
        Catch ex As Exception
        End Try
        Return elemGuid
    End Function
    ''' <summary>
    ''' Midpoint of the box on each axis: for example, (0,0,0) to (4,2,6) gives (2,1,3). An
    ''' exception leaves the origin and is logged as a debug message.
    ''' </summary>
    Private Function extentsCenter(ByVal Extents As Extents3d) As Point3d
        Dim center As Point3d = Point3d.Origin
        Try
            center = New Point3d((Extents.MaxPoint.X + Extents.MinPoint.X) / 2, (Extents.MaxPoint.Y + Extents.MinPoint.Y) / 2, (Extents.MaxPoint.Z + Extents.MinPoint.Z) / 2)
        Catch ex As Exception
            MessageAdd2("Error getting entity extents: " + ex.Message, , MsgTypes.Msg_Debug)
        End Try
        Return center
    End Function

#End Region
    ''' <summary>
    ''' Reads "KEY:value" lines. Keys ignore case, and unknown keys and blank lines are skipped. The
    ''' value is the text after the first colon. Each line writes its field at once, so lines read
    ''' before a failure stay in effect, also for later runs.
    ''' </summary>
    Private Function readConfig(ByVal FilePath As String) As Boolean
        Dim success As Boolean = True

        Try
            ' A missing file is reported and gives False without changing any field.
            If IO.File.Exists(FilePath) Then
                Dim s() As String = IO.File.ReadAllLines(FilePath)
                For Each line As String In s
                    ' A line without a colon gives a single part, so for a known key, reading
                    ' linePars(1) throws and the catch returns False. Keys are not trimmed, so '
                    ' DBNAME:x' with a leading space is skipped as unknown.
                    Dim linePars As String() = Split(line, ":", 2)
                    Select Case linePars(0).ToUpper
                        Case "SERVERNAME"
                            ' For SERVERNAME, DBNAME and the three table keys, an empty or blank
                            ' value sets False and ends reading after this line.
                            If Not String.IsNullOrWhiteSpace(linePars(1)) Then
                                pServer = linePars(1).Trim
                            Else
                                success = False
                            End If

                        Case "DBNAME"
                            If Not String.IsNullOrWhiteSpace(linePars(1)) Then
                                pDBName = linePars(1).Trim
                            Else
                                success = False
                            End If
                        Case "DWGTABLE"
                            If Not String.IsNullOrWhiteSpace(linePars(1)) Then
                                pDWGDataTableName = linePars(1).Trim
                            Else
                                success = False
                            End If
                        Case "DWGELEMENTTABLE"
                            If Not String.IsNullOrWhiteSpace(linePars(1)) Then
                                pElementDataTableName = linePars(1).Trim
                            Else
                                success = False
                            End If
                        Case "COMMANDTABLE"
                            If Not String.IsNullOrWhiteSpace(linePars(1)) Then
                                pCommandTableName = linePars(1).Trim
                            Else
                                success = False
                            End If
                        Case "USERTABLE"
                            ' USERTABLE, USERNAME and PASSWORD are taken even when empty, unlike
                            ' the keys above.
                            pUserDataTableName = linePars(1).Trim
                        Case "USERNAME"
                            pUser = linePars(1).Trim
                        Case "PASSWORD"
                            pPWD = linePars(1).Trim
                        Case "INTEGRATEDSECURITY"
                            ' Only the value TRUE, in any letter case and with surrounding spaces,
                            ' turns integrated security on; any other value turns it off.
                            If linePars(1).Trim.ToUpper = "TRUE" Then
                                pUseIntegratedSecurity = True
                            Else
                                pUseIntegratedSecurity = False
                            End If
                    End Select
                    ' Checked after every line, so the first failing key ends the loop. Keys that
                    ' do not appear keep their defaults or earlier values.
                    If Not success Then Exit For
                Next

            Else
                MessageAdd2("Config file '" + FilePath + "' does not exist.")
                success = False
            End If
        Catch ex As Exception
            MessageAdd2("Error reading config file '" + FilePath + "'. " + ex.Message)
            success = False
        End Try



        Return success
    End Function
    ''' <summary>
    ''' The .NET type name becomes the element type, for example 'DBText', 'Line' or
    ''' 'LayerTableRecord'.
    ''' </summary>
    Private Function getCADTypeString(ByVal Entity As DBObject) As String

        Dim typeString As String = Entity.GetType.Name
        Return typeString
    End Function
    ''' <summary>
    ''' Thin wrapper over bulkInsertLimited with pBulkInsertLimit. bulkInsertLimited reports its own
    ''' insert errors without rethrowing, so they do not reach this catch, and the result stays
    ''' True.
    ''' </summary>
    Friend Shared Function insertSQLData(ByRef SQLDB As ISHSQLDB, ByVal Elements As List(Of Object), ByVal TableName As String) As Boolean
        Dim success As Boolean = True
        Try
            bulkInsertLimited(SQLDB, TableName, Elements, pBulkInsertLimit)


        Catch ex As Exception
            success = False
            MessageAdd2("Error inserting elements into table '" + TableName + "'. " + ex.Message)
        End Try

        Return success
    End Function
    ''' <summary>
    ''' Inserts one command row with named parameters; Command_Number comes from the shared counter
    ''' in SQL_DWGCommand.
    ''' </summary>
    Friend Shared Function insertSQLDWGCommand(ByRef SQLDB As ISHSQLDB, ByVal DWGCommandElement As SQL_DWGCommand, ByVal TableName As String) As Boolean
        Dim success As Boolean = True
        Try

            Dim params As New List(Of TORTERIOParameter)
            params.Add(New TORTERIOParameter("ID", DWGCommandElement.ID))
            params.Add(New TORTERIOParameter("userID", DWGCommandElement.USER_ID))
            params.Add(New TORTERIOParameter("dwgID", DWGCommandElement.File_ID))
            params.Add(New TORTERIOParameter("commandName", DWGCommandElement.Command_Name))
            params.Add(New TORTERIOParameter("commandStart", DWGCommandElement.Command_Start))

            ' An end time left at Nothing, which for DateTime is DateTime.MinValue, is written as
            ' NULL, so commands without an end have no end time in the table.
            If DWGCommandElement.Command_End = Nothing Then
                params.Add(New TORTERIOParameter("commandEnd", DBNull.Value))
            Else
                params.Add(New TORTERIOParameter("commandEnd", DWGCommandElement.Command_End))
            End If

            params.Add(New TORTERIOParameter("commandEndStatus", DWGCommandElement.Command_EndStatus))
            params.Add(New TORTERIOParameter("commandError", DWGCommandElement.Command_Error))
            params.Add(New TORTERIOParameter("layoutName", DWGCommandElement.Layout_Name))
            params.Add(New TORTERIOParameter("commandType", DWGCommandElement.Command_Type))
            params.Add(New TORTERIOParameter("commandNum", DWGCommandElement.Command_Number))

            ' The column list and the VALUES list pair up by position, and each parameter name
            ' must match a name added above.
            Dim tablecommand As String = "Insert Into " + TableName + " (ID, Command_Number, USER_ID, File_ID, Command_Name, Command_Start, Command_End, Command_EndStatus, Command_Error, Layout_Name, Command_Type) "
            tablecommand += "VALUES (@ID, @commandNum, @userID, @dwgID, @commandName, @commandStart, @commandEnd, @commandEndStatus, @commandError, @layoutName, @commandType)"
            SQLDB.RunNonqueryParam(tablecommand, params)


        Catch ex As Exception
            success = False
            MessageAdd2("Error inserting elements into table '" + TableName + "'. " + ex.Message)
        End Try

        Return success
    End Function
    Friend Shared Function editDBEntry(ByRef SQLDB As ISHSQLDB, ByVal TableName As String, ByVal RowID As Guid, ByVal newValues As List(Of (Category As String, Value As Object))) As Boolean
        Dim success As Boolean = True
        Try

            Dim params As New List(Of TORTERIOParameter)
            params.Add(New TORTERIOParameter("ID", RowID))

            Dim comtxt As String = "UPDATE " + TableName + " SET "
            For n As Integer = 0 To newValues.Count - 1
                params.Add(New TORTERIOParameter(newValues(n).Category, newValues(n).Value))
                comtxt += newValues(n).Category + " = @" + newValues(n).Category
                ' A comma follows every pair except the last.
                If n < newValues.Count - 1 Then comtxt += ", "
            Next
            comtxt += " WHERE ID = @ID"
            SQLDB.RunNonqueryParam(comtxt, params)


        Catch ex As Exception
            success = False
            MessageAdd2("Error inserting elements into table '" + TableName + "'. " + ex.Message)
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Local time plus one millisecond; it serves as Last_Save of file rows and as the default
    ''' start time of command rows.
    ''' </summary>
    Friend Shared Function getCurrentTime() As DateTime
        Return DateTime.Now.AddMilliseconds(1)
    End Function
    ''' <summary>
    ''' Joins every address the DNS lookup returns for the host with ';', so two addresses give
    ''' 'a;b'. A failed lookup throws to the caller.
    ''' </summary>
    Friend Shared Function getIPString(ByVal HostName As String) As String

        Dim ips As String = String.Join(";", System.Net.Dns.GetHostEntry(HostName).AddressList.ToList)
        Return ips
    End Function

    ''' <summary>
    ''' One element row. The constructor fixes every value except Parent_ID, which stays writable so
    ''' a parent can be set after the row is built. Only X and Y of the bounding box are kept. Geom
    ''' converts the stored geometry through SDOGeom, or gives Nothing when the builder supplied
    ''' none, as for layer rows and generic rows.
    ''' </summary>
    Private Class SQL_Element
        Private pID As Guid
        Private pFile_ID As Guid

        Private pElementtype As String
        Private pLayer As String
        Private pText_Style As String
        Private pText As String

        Private pText_Rotation As Double
        Private pText_Height As Double

        Private pColor As String
        Private pLayoutname As String

        Private pBoundingboxMinX As Double
        Private pBoundingboxMinY As Double
        Private pBoundingboxMaxX As Double
        Private pBoundingboxMaxY As Double

        Private pX As Double
        Private pY As Double
        Private pZ As Double

        Private pDiameter As Double


        Private pBlockname As String
        Private pHandle As String
        Private pParentHandle As String
        Private pParentID As Guid

        Private pAttrName As String


        Private pInfo As String
        Private pGeom As Geo.TORTERIOSpatialGeom

        ''' <summary>
        ''' Rounding to 8 decimals stores a position X of 12.3456789012 as 12.3456789. An omitted
        ''' ParentID is Guid.Empty, and an omitted tgeom makes Geom return Nothing.
        ''' </summary>
        Sub New(ByVal GUID As Guid, ByVal DWGID As Guid, ByVal Elemtype As String, ByVal LayerName As String, ByVal ColorIndex As String, ByVal Boundbox As Extents3d, ByVal Layout As String, ByVal Pos As Point3d, Optional ByVal Handle As String = "", Optional ByVal ParentHandle As String = "", Optional ByVal TextStyle As String = "", Optional ByVal TextString As String = "", Optional ByVal TextRotation As Double = 0.0, Optional ByVal TextHeight As Double = 0.0, Optional ByVal Diameter As Double = 0.0, Optional ByVal Blockname As String = "", Optional ByVal AttrName As String = "", Optional ByVal Info As String = "", Optional ByVal ParentID As Guid = Nothing, Optional ByVal tgeom As Geo.TORTERIOSpatialGeom = Nothing)

            pID = GUID
            pFile_ID = DWGID
            pElementtype = Elemtype
            pLayer = LayerName
            pText_Style = TextStyle
            pText = TextString
            pText_Rotation = Math.Round(TextRotation, 8)
            pColor = ColorIndex

            pLayoutname = Layout
            pBoundingboxMinX = Math.Round(Boundbox.MinPoint.X, 8)
            pBoundingboxMinY = Math.Round(Boundbox.MinPoint.Y, 8)
            pBoundingboxMaxX = Math.Round(Boundbox.MaxPoint.X, 8)
            pBoundingboxMaxY = Math.Round(Boundbox.MaxPoint.Y, 8)
            pX = Math.Round(Pos.X, 8)
            pY = Math.Round(Pos.Y, 8)
            pZ = Math.Round(Pos.Z, 8)
            pText_Height = Math.Round(TextHeight, 8)
            pDiameter = Math.Round(Diameter, 8)
            pBlockname = Blockname
            pHandle = Handle
            pParentHandle = ParentHandle
            pParentID = ParentID
            'Attribute Name for AttDefs & Refs
            pAttrName = AttrName
            pInfo = Info
            pGeom = tgeom
        End Sub
        Public ReadOnly Property ID As Guid
            Get
                Return pID
            End Get
        End Property
        Public ReadOnly Property File_ID As Guid
            Get
                Return pFile_ID
            End Get
        End Property
        Public ReadOnly Property Elementtype As String
            Get
                Return pElementtype
            End Get
        End Property
        Public ReadOnly Property Layer As String
            Get
                Return pLayer
            End Get
        End Property
        Public ReadOnly Property Text_Style As String
            Get
                Return pText_Style
            End Get
        End Property
        Public ReadOnly Property Attribute_Name As String
            Get
                Return pAttrName
            End Get
        End Property
        Public ReadOnly Property Text As String
            Get
                Return pText
            End Get
        End Property
        Public ReadOnly Property Text_Rotation As Double
            Get
                Return pText_Rotation
            End Get
        End Property
        Public ReadOnly Property Text_Height As Double
            Get
                Return pText_Height
            End Get
        End Property
        Public ReadOnly Property Color As String
            Get
                Return pColor
            End Get

        End Property
        Public ReadOnly Property BoundsMax_X As Double
            Get
                Return pBoundingboxMaxX
            End Get

        End Property
        Public ReadOnly Property BoundsMax_Y As Double
            Get
                Return pBoundingboxMaxY
            End Get

        End Property
        Public ReadOnly Property BoundsMin_X As Double
            Get
                Return pBoundingboxMinX
            End Get

        End Property
        Public ReadOnly Property BoundsMin_Y As Double
            Get
                Return pBoundingboxMinY
            End Get

        End Property
        Public ReadOnly Property Layoutname As String
            Get
                Return pLayoutname
            End Get

        End Property
        Public ReadOnly Property Position_X As Double
            Get
                Return pX
            End Get

        End Property
        Public ReadOnly Property Position_Y As Double
            Get
                Return pY
            End Get

        End Property
        Public ReadOnly Property Position_Z As Double
            Get
                Return pZ
            End Get

        End Property
        Public ReadOnly Property Diameter As Double
            Get
                Return pDiameter
            End Get

        End Property
        Public ReadOnly Property Blockname As String
            Get
                Return pBlockname
            End Get

        End Property
        Public ReadOnly Property Info As String
            Get
                Return pInfo
            End Get

        End Property
        Public ReadOnly Property Handle As String
            Get
                Return pHandle
            End Get

        End Property
        Public ReadOnly Property Parent_Handle As String
            Get
                Return pParentHandle
            End Get

        End Property
        Public Property Parent_ID() As Guid
            Get
                Return pParentID
            End Get
            Set(ByVal value As Guid)
                pParentID = value
            End Set
        End Property
        Public ReadOnly Property Geom() As Microsoft.SqlServer.Types.SqlGeometry
            Get
                If Not pGeom Is Nothing Then
                    Return pGeom.SDOGeom
                Else
                    Return Nothing
                End If
            End Get

        End Property

    End Class
    ''' <summary>
    ''' File row. Last_Save is the time the object is built, taken through getCurrentTime, not a
    ''' time read from the file.
    ''' </summary>
    Friend Class SQL_DWGData
        Private pFile_ID As Guid
        Private pFile_Name As String
        Private pFile_Path As String
        Private pFile_Extension As String
        Private pUsername As String
        Private pDevice As String
        Private pIP As String
        Private pCAD_Version As String
        Private pLastSave As DateTime
        Private pSize As Double

        Sub New(ByVal DWGID As Guid, ByVal FileName As String, ByVal FilePath As String, ByVal User As String, ByVal Devicename As String, ByVal IP As String, ByVal Size As Double, Optional ByVal CADversion As String = "")

            pFile_ID = DWGID
            pFile_Name = FileName
            pFile_Path = FilePath
            ' GetExtension includes the dot, as in '.dwg', and gives an empty string when the path
            ' has no extension.
            pFile_Extension = System.IO.Path.GetExtension(FilePath)
            pUsername = User
            pDevice = Devicename
            pIP = IP
            pCAD_Version = CADversion
            pLastSave = getCurrentTime()
            pSize = Size
        End Sub
        Public ReadOnly Property File_ID As Guid
            Get
                Return pFile_ID
            End Get
        End Property
        Public ReadOnly Property File_Name As String
            Get
                Return pFile_Name
            End Get
        End Property
        Public ReadOnly Property File_Path As String
            Get
                Return pFile_Path
            End Get
        End Property
        Public ReadOnly Property File_Extension As String
            Get
                Return pFile_Extension
            End Get
        End Property
        Public ReadOnly Property File_Size As Double
            Get
                Return pSize
            End Get
        End Property
        Public ReadOnly Property Last_Save As DateTime
            Get
                Return pLastSave
            End Get
        End Property
        Public ReadOnly Property Username As String
            Get
                Return pUsername
            End Get
        End Property
        Public ReadOnly Property Device As String
            Get
                Return pDevice
            End Get
        End Property
        Public ReadOnly Property IP As String
            Get
                Return pIP
            End Get
        End Property
        Public ReadOnly Property CAD_Version As String
            Get
                Return pCAD_Version
            End Get
        End Property
    End Class
    ''' <summary>
    ''' User row keyed by User_ID; Device holds the host name, and IP holds the ';'-joined address
    ''' list.
    ''' </summary>
    Friend Class SQL_UserData
        Private pUser_ID As Guid
        Private pUsername As String
        Private pDevice As String
        Private pIP As String

        Sub New(ByVal UserID As Guid, ByVal User As String, ByVal Devicename As String, ByVal IP As String)

            pUser_ID = UserID
            pUsername = User
            pDevice = Devicename
            pIP = IP

        End Sub
        Public ReadOnly Property User_ID As Guid
            Get
                Return pUser_ID
            End Get
        End Property
        Public ReadOnly Property Username As String
            Get
                Return pUsername
            End Get
        End Property
        Public ReadOnly Property Device As String
            Get
                Return pDevice
            End Get
        End Property
        Public ReadOnly Property IP As String
            Get
                Return pIP
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Command row. Counter is shared by all instances in the process and numbers them from 0 in
    ''' creation order, which gives Command_Number; it starts at 0 again in each new process.
    ''' </summary>
    Friend Class SQL_DWGCommand
        Private pID As Guid
        Private pDWGID As Guid
        Private pUserID As Guid
        Private pCommand As String
        Private pStartTime As DateTime
        Private pEndTIme As DateTime
        Private pEndStatus As String
        Private pError As String
        Private pLayoutName As String
        Private pCommandType As String
        Private pCommNum As Integer
        Private Shared Counter As Integer = 0

        Sub New(ByVal ID As Guid, ByVal UserID As Guid, ByVal CommandString As String, ByVal StartTime As DateTime, Optional ByVal EndTime As DateTime = Nothing, Optional ByVal DWGID As Guid = Nothing, Optional ByVal EndStatus As String = "", Optional ByVal ErrorMsg As String = "", Optional ByVal LayoutName As String = "", Optional ByVal CommandType As String = "")

            pID = ID
            pDWGID = DWGID
            pUserID = UserID
            pCommand = CommandString
            ' A StartTime of Nothing, which is DateTime.MinValue, is replaced by the current time.
            If StartTime = Nothing Then
                pStartTime = getCurrentTime()
            Else
                pStartTime = StartTime
            End If
            If EndTime = Nothing Then
                pEndTIme = Nothing
            Else
                pEndTIme = EndTime
            End If
            pEndStatus = EndStatus
            pError = ErrorMsg
            pLayoutName = LayoutName
            pCommandType = CommandType
            pCommNum = Counter
            Counter += 1
        End Sub
        Public ReadOnly Property ID As Guid
            Get
                Return pID
            End Get
        End Property
        Public ReadOnly Property File_ID As Guid
            Get
                Return pDWGID
            End Get
        End Property
        Public ReadOnly Property USER_ID As Guid
            Get
                Return pUserID
            End Get
        End Property
        Public ReadOnly Property Command_Name As String
            Get
                Return pCommand
            End Get
        End Property
        Public ReadOnly Property Command_Start As DateTime
            Get
                Return pStartTime
            End Get
        End Property
        Public Property Command_End As DateTime
            Get
                Return pEndTIme
            End Get
            Set(value As DateTime)
                pEndTIme = value
            End Set

        End Property
        Public Property Command_EndStatus As String
            Get
                Return pEndStatus
            End Get
            Set(value As String)
                pEndStatus = value
            End Set
        End Property
        Public Property Command_Error As String
            Get
                Return pError
            End Get
            Set(value As String)
                pError = value
            End Set
        End Property
        Public Property Layout_Name As String
            Get
                Return pLayoutName
            End Get
            Set(value As String)
                pLayoutName = value
            End Set
        End Property
        Public Property Command_Type As String
            Get
                Return pCommandType
            End Get
            Set(value As String)
                pCommandType = value
            End Set
        End Property
        Public ReadOnly Property Command_Number As Integer
            Get
                Return pCommNum
            End Get
        End Property

    End Class

    'Reaktiviere:
    Friend Shared Sub zoomToObject(ByVal Handle As String, ByVal Layout As String)

        ' Switches to the layout named in Layout, or to Model if no such layout exists, then
        ' highlights the entity with the given handle in the active drawing and sets a view around
        ' its extents. A missing object, a non-entity or an entity without extents shows a message
        ' instead. The transaction is committed only after a successful zoom; otherwise disposing
        ' it drops everything.
        Dim TrAct As Transaction = Nothing
        Dim ZoomView As ViewTableRecord = Nothing

        Dim DocLock As DocumentLock = Nothing
        Try
            Dim doc As Document = Application.DocumentManager.MdiActiveDocument
            Dim db As Database = doc.Database
            Dim ed As Editor = doc.Editor
            ' The lock lets the document be changed when this runs outside a command, as it does
            ' when called from a modeless window.
            DocLock = doc.LockDocument()
            TrAct = db.TransactionManager.StartTransaction


            'get Entity for Handle
            Dim obj As DBObject = TORTERIOAcTools.getObjectByHandle(TrAct, db, Handle.ToString, OpenMode.ForRead)


            If Not obj Is Nothing Then

                Dim lm As LayoutManager = LayoutManager.Current
                'Check if Layout in blocktabelrecord fits to current Layout.  If not, check if ModelSpace, if not, check if paperspace
                If lm.LayoutExists(Layout) Then
                    lm.CurrentLayout = Layout
                Else
                    lm.CurrentLayout = "model"
                End If

                Dim entity As Entity = TryCast(obj, Entity)
                If Not entity Is Nothing Then

                    Dim entExtent As Extents3d = getEntityExtents(entity)
                    ' Comparing with Nothing tests against the default Extents3d, which
                    ' getEntityExtents returns when it finds no extents.
                    If entExtent = Nothing Then
                        MsgBox("Objekt wurde nicht in aktueller Zeichnung gefunden")
                    Else
                        Dim Max As Point3d = entExtent.MaxPoint
                        Dim Min As Point3d = entExtent.MinPoint

                        'Center PT
                        Dim CenterPT As New Point3d((Max.X + Min.X) / 2, (Max.Y + Min.Y) / 2, 0)


                        Dim Center As Point3d
                        ' A 2 by 2 view remains for an object whose extents are a single point,
                        ' such as an attribute handled by the fallback in getEntityExtents.
                        Dim Height As Double = 2.0
                        Dim Width As Double = 2.0

                        ZoomView = New ViewTableRecord


                        'Calc Heig / Width
                        If Not Max.IsEqualTo(Min) Then
                            'Größe der betreffenden Objekts
                            Height = (Max.Y - Min.Y) * 1.4285714285714286
                            ' The factor is 10/7, so the object fills 70 percent of the view's
                            ' height and width: an object 7 units high gets a view 10 units high.
                            Width = (Max.X - Min.X) * 1.4285714285714286
                        End If

                        'Center also 2D 
                        Center = CenterPT

                        'Highlight des Objekts
                        entity.Highlight()

                        'Übergabe an Zoom-View
                        ZoomView.Height = Height
                        ZoomView.Width = Width
                        ' Target is placed on the object's center and CenterPoint at the origin of
                        ' view coordinates, so the view is centered on the target.
                        ZoomView.Target = Center
                        ZoomView.CenterPoint = Point2d.Origin


                        ed.SetCurrentView(ZoomView)
                        TrAct.Commit()


                    End If
                Else
                    MsgBox("Objekt wurde nicht in aktueller Zeichnung gefunden")
                End If
            Else
                MsgBox("Objekt wurde nicht in aktueller Zeichnung gefunden")
            End If

        Catch ex As Exception

            MsgBox("Fehler beim Zoomen: " + ex.Message + ". Funktion abgebrochen")
        Finally
            If TrAct IsNot Nothing Then
                TrAct.Dispose()
                TrAct = Nothing
            End If
            If DocLock IsNot Nothing Then
                DocLock.Dispose()
                DocLock = Nothing
            End If
            ' The ViewTableRecord is only passed to SetCurrentView and is not added to the
            ' database, so it is disposed here.
            If ZoomView IsNot Nothing Then
                ZoomView.Dispose()
                ZoomView = Nothing
            End If
        End Try

    End Sub


    ''' <summary>
    ''' Returns the entity's extents or, for attribute references and definitions that have none, a
    ''' box of zero size at their position. Other entities without extents give the default
    ''' Extents3d, which zoomToObject treats as not found.
    ''' </summary>
    Private Shared Function getEntityExtents(ByVal Entity As Entity) As Extents3d

        Dim EntityBound As Extents3d = Nothing
        ' GeometricExtents throws for entities without extents; the empty catch leaves the default
        ' so the fallbacks below can run.
        Try
            EntityBound = Entity.GeometricExtents()
        Catch ex As Exception

        End Try
        If EntityBound = Nothing Then
            Dim t As Type = Entity.GetType
            If t = GetType(AttributeReference) Then
                Dim AttRef As AttributeReference = Entity
                EntityBound = New Extents3d(AttRef.Position, AttRef.Position)
            ElseIf t = GetType(AttributeDefinition) Then
                Dim AttDef As AttributeDefinition = Entity
                EntityBound = New Extents3d(AttDef.Position, AttDef.Position)
            End If

        End If

        getEntityExtents = EntityBound

    End Function


End Class
