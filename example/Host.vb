Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime

''' <summary>
''' The example host: a console program that does AutoCAD's part for the plug-in on the AutoCAD
''' stand-in. It loads the plug-in, opens the drawing named on its command line and reads typed
''' commands one a line, raising the events AutoCAD raises for each: the plug-in's commands by
''' their global names, OPEN file, CLOSE, QSAVE, SETVAR name value and LAYOUT name. A command
''' followed by *Cancel* is cancelled, one that throws has failed, any other word is unknown.
''' </summary>
Public Module Host
    Private ReadOnly pCommands As New Dictionary(Of String, MethodInfo)
    Private ReadOnly pInstances As New Dictionary(Of (Document, Type), Object)
    Private ReadOnly pBuiltIn As String() = {"OPEN", "CLOSE", "QSAVE", "SETVAR", "LAYOUT"}

    Public Sub Main(args As String())
        LoadPlugIn("TORTERIO")
        Application.DocumentManager.Open(args(0))
        Do
            Console.Write(vbLf & "Command: ")
            Dim line As String = Console.ReadLine()
            If line Is Nothing Then Exit Do
            Execute(line)
        Loop
    End Sub

    ''' <summary>
    ''' Registers the plug-in's CommandMethod commands by their global names. Types that cannot load
    ''' here (the WPF search surface under Mono) are passed over.
    ''' </summary>
    Public Sub LoadPlugIn(assemblyName As String)
        Dim types As Type()
        Try
            types = Assembly.Load(assemblyName).GetTypes
        Catch ex As ReflectionTypeLoadException
            types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray
        End Try
        For Each method In types.SelectMany(Function(t) t.GetMethods)
            Dim command = method.GetCustomAttribute(Of CommandMethodAttribute)
            If command IsNot Nothing Then pCommands(command.GlobalName.ToUpper) = method
        Next
    End Sub

    Public Sub Execute(line As String)
        Dim words = line.Trim.Split({" "c}, 2, StringSplitOptions.RemoveEmptyEntries)
        If words.Length = 0 Then Return
        Dim name = words(0).ToUpper
        Dim argument = If(words.Length > 1, words(1).Trim, "")
        Dim doc = Application.DocumentManager.MdiActiveDocument
        If Not pCommands.ContainsKey(name) AndAlso Not pBuiltIn.Contains(name) Then
            doc?.RaiseCommand("UnknownCommand", name)
            Console.Write("Unknown command """ & name & """.")
            Return
        End If
        If name = "CLOSE" Then
            doc?.CloseAndDiscard()
            Return
        End If
        doc?.RaiseCommand("CommandWillStart", name)
        If argument = "*Cancel*" Then
            doc?.RaiseCommand("CommandCancelled", name)
            Return
        End If
        Try
            Run(name, argument, doc)
            doc?.RaiseCommand("CommandEnded", name)
        Catch ex As System.Exception
            Console.Write(name & " failed: " & If(ex.InnerException, ex).Message)
            doc?.RaiseCommand("CommandFailed", name)
        End Try
    End Sub

    Private Sub Run(name As String, argument As String, doc As Document)
        Select Case name
            Case "OPEN"
                Application.DocumentManager.Open(argument)
            Case "QSAVE"
                doc.Database.SaveAs(doc.Name)
            Case "SETVAR"
                Dim parts = argument.Split({" "c}, 2)
                Core.Application.SetSystemVariable(parts(0), parts(1))
            Case "LAYOUT"
                LayoutManager.Current.CurrentLayout = argument
            Case Else
                ' Instance commands get one instance of their class per document.
                Dim method = pCommands(name)
                Dim target As Object = Nothing
                If Not method.IsStatic AndAlso Not pInstances.TryGetValue((doc, method.DeclaringType), target) Then
                    target = Activator.CreateInstance(method.DeclaringType)
                    pInstances((doc, method.DeclaringType)) = target
                End If
                method.Invoke(target, Nothing)
        End Select
    End Sub
End Module
