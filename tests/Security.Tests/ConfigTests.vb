Imports System.IO
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Windows.Forms
Imports SysaLix.Common.Logger
Imports Xunit

''' <summary>
''' xUnit runs the test classes that share the "Wrapper" collection one after another, not in
''' parallel. That matters because these tests set Wrapper.ProjectFile on the type itself, so every
''' Wrapper call in the test reads that one shared setting.
''' </summary>
<Collection("Wrapper")>
Public Class ConfigTests

    <Fact>
    Public Sub ValuesAreSavedAddedAndReadBackKeepingTheComments()
        ' Each test works in a folder of its own and deletes it in Finally, so a failed assertion
        ' still removes the files.
        Dim dir As String = LoggingTests.NewDir()
        Try
            ' The config written here must also hold the comment "<!-- keep this comment -->",
            ' because the asserts further down expect that comment to survive a save and an add.
            Dim file As String = LoggingTests.WriteConfig(dir, "Color", "red")
            Wrapper.ProjectFile = file
            Assert.Equal("red", Wrapper.GetValueFromAppConfig("Color"))
            ' Saving over a key that already exists reports True.
            Assert.True(Wrapper.SaveValueToAppConfig("Color", "blue"))
            ' An empty string back means the key was added. The arguments are the key, the value,
            ' the section ("" for appSettings), a type name and a comment. The comment is written
            ' above the entry as <!-- "Size" size in cm -->.
            Assert.Equal("", Wrapper.AddKeyToAppConfig("Size", "3", "", "String", "size in cm"))
            Assert.Equal("blue", Wrapper.GetValueFromAppConfig("Color"))
            Assert.Equal("3", Wrapper.GetValueFromAppConfig("Size"))
            ' A key that is absent gives Nothing, not an empty string.
            Assert.Null(Wrapper.GetValueFromAppConfig("Missing"))
            Dim text As String = System.IO.File.ReadAllText(file)
            Assert.Contains("<!-- keep this comment -->", text)
            Assert.Contains("<!-- ""Size"" size in cm -->", text)
            Assert.Contains("<add key=""Size"" value=""3"" />", text)
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub KeysOfOtherSectionsAndMissingFilesGiveNothing()
        Dim dir As String = LoggingTests.NewDir()
        Try
            Wrapper.ProjectFile = LoggingTests.WriteConfig(dir)
            ' "network" names a section of its own, so Port goes there and not into appSettings.
            Assert.Equal("", Wrapper.AddKeyToAppConfig("Port", "8080", "network", "Int32", ""))
            Assert.Equal("8080", Wrapper.GetValueFromAppConfig("Port", "network"))
            ' Without a section name only appSettings is searched, so Port is not found there.
            Assert.Null(Wrapper.GetValueFromAppConfig("Port"))
            ' Pointing at a file that does not exist gives Nothing, not an exception.
            Wrapper.ProjectFile = Path.Combine(dir, "none.config")
            Assert.Null(Wrapper.GetValueFromAppConfig("Port"))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub AppConfigFormUpdatesAValueAndItsCommentAndUndoRestoresTheFile()
        Dim dir As String = LoggingTests.NewDir()
        Try
            ' AppConfigFormWidth and AppConfigFormHeight are the keys the form reads for its size
            ' at Load. They also show up in its own list of settings.
            Dim file As String = LoggingTests.WriteConfig(dir, "Color", "red", "Size", "3", "AppConfigFormWidth", "600", "AppConfigFormHeight", "400")
            Dim original As String = System.IO.File.ReadAllText(file)
            Using form As New SysaLix.Common.XML.AppConfigForm With {.ConfigFileName = file}
                ' Show raises Load, which sizes the form from the two geometry keys and fills
                ' lvSettings.
                form.Show()
                Assert.Equal(New Drawing.Size(600, 400), form.Size)
                ' Controls.Find with True searches nested containers too. Taking element 0 throws
                ' if no control of that name exists.
                Dim find = Function(name As String) form.Controls.Find(name, True)(0)
                Assert.Equal({"&Undo All", "&Update Item"}, {find("cmdUndo").Text, find("cmdUpdate").Text})
                ' ToolTip is a non-public instance property, so the test reads it through
                ' reflection.
                Dim tips As ToolTip = CType(form.GetType().GetProperty("ToolTip", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), ToolTip)
                Assert.Equal("Restore old config file", tips.GetToolTip(find("cmdUndo")))
                Dim list As ListView = CType(find("lvSettings"), ListView)
                ' The items are sorted by key name, so Color lands at index 2 among the four.
                Assert.Equal({"AppConfigFormHeight", "AppConfigFormWidth", "Color", "Size"}, list.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).ToArray())
                ' Selecting an item fills txtSettingValue with that key's current value.
                list.Items(2).Selected = True
                Assert.Equal("red", find("txtSettingValue").Text)
                find("txtSettingValue").Text = "blue"
                find("txtSettingComment").Text = "main colour"
                ' PerformClick runs the Click handler. Update writes both the new value and the
                ' comment line to the file, while the other comments stay.
                CType(find("cmdUpdate"), Button).PerformClick()
                Dim text As String = System.IO.File.ReadAllText(file)
                Assert.Contains("<add key=""Color"" value=""blue"" />", text)
                Assert.Contains("<!-- ""Color"" main colour -->", text)
                Assert.Contains("<!-- keep this comment -->", text)

                ' Undo All must give back the file exactly as it was before the first update, byte
                ' for byte in text.
                CType(find("cmdUndo"), Button).PerformClick()
                Assert.Equal(original, System.IO.File.ReadAllText(file))
                ' The width is changed just before Close. Closing stores it as AppConfigFormWidth,
                ' and the assert after the Using reads that value back.
                form.Width = 520
                form.Close()
            End Using
            ' Closing saves the geometry that Load reads.
            Assert.Equal("520", New SysaLix.Common.XML.AppSettings(file, "appSettings").GetValue("AppConfigFormWidth"))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub ErrorFormShowsTheInnermostErrorAndCopiesItWithTheStack()
        Dim details As String = Nothing
        ' Tags numbered past 10 are found as well.
        FixIt.countError = 11
        Try
            Try
                Throw New IOException("disk is full")
            Catch inner As Exception
                ' The outer message carries the inner exception's ErrorDetails text inside it, so
                ' the details nest one error within another.
                Throw New Exception("saving failed" & vbCrLf & FixIt.ErrorDetails(inner))
            End Try
        Catch outer As Exception
            details = FixIt.ErrorDetails(outer)
        End Try
        Using form As New ErrorForm With {.ClipboardMsg = details}
            form.Show()
            Dim find = Function(name As String) form.Controls.Find(name, True)(0)
            ' txtFirstError shows only the innermost error, the IOException with its base type,
            ' and leaves out the outer "saving failed".
            Dim first As String = find("txtFirstError").Text
            Assert.Contains("disk is full", first)
            Assert.Contains("Base = System.IO.IOException", first)
            Assert.DoesNotContain("saving failed", first)
            ' The stack trace box holds the whole text, outer message included.
            Assert.Contains("saving failed", find("txtStackTrace").Text)
            Assert.False(find("btnCopy").Visible)
            ' WinForms PerformClick does nothing on a button that cannot be selected. So btnCopy,
            ' which starts hidden, only copies because btnStackTrace has made it visible first.
            CType(find("btnStackTrace"), Button).PerformClick()
            CType(find("btnCopy"), Button).PerformClick()
            Dim copied As String = Clipboard.GetText()
            Assert.Contains("disk is full", copied)
            Assert.Contains("saving failed", copied)
            CType(find("btnClose"), Button).PerformClick()
            ' Clicking btnClose leaves the form disposed, so the Dispose at the end of Using meets
            ' a form already disposed.
            Assert.True(form.IsDisposed)
        End Using
    End Sub

    ''' <summary>
    ''' A program whose .config under APPDATA sets Obfuscation: the form it makes hides the
    ''' stack. Runs as its own process, since the form reads the config of the entry program.
    ''' </summary>
    <Fact>
    Public Sub ErrorFormOfAProgramReadsObfuscationFromItsConfig()
        Dim dir As String = LoggingTests.NewDir()
        Try
            ' AssemblyBuilderAccess.Save with dir makes the emitted assembly writable to that
            ' folder, where mono later starts it.
            Dim builder As AssemblyBuilder = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName("ErrApp"), AssemblyBuilderAccess.Save, dir)
            Dim type As TypeBuilder = builder.DefineDynamicModule("ErrApp.exe", "ErrApp.exe").DefineType("Program", TypeAttributes.Public)
            Dim main As MethodBuilder = type.DefineMethod("Main", MethodAttributes.Public Or MethodAttributes.Static, GetType(Void), System.Type.EmptyTypes)
            ' Console.Write(New ErrorForm().Obfuscation)
            Dim il As ILGenerator = main.GetILGenerator()
            il.Emit(OpCodes.Newobj, GetType(ErrorForm).GetConstructor(System.Type.EmptyTypes))
            il.Emit(OpCodes.Ldfld, GetType(ErrorForm).GetField("Obfuscation"))
            il.Emit(OpCodes.Call, GetType(Console).GetMethod("Write", {GetType(Boolean)}))
            il.Emit(OpCodes.Ret)
            ' The type has to be created before the entry point is set and the assembly saved.
            type.CreateType()
            builder.SetEntryPoint(main)
            builder.Save("ErrApp.exe")
            Directory.CreateDirectory(Path.Combine(dir, "ErrApp"))
            ' The config ends up as APPDATA\ErrApp\ErrApp.exe.config, named after the entry
            ' program. This is the file the child's ErrorForm is expected to read.
            System.IO.File.Move(LoggingTests.WriteConfig(dir, "Obfuscation", "True"), Path.Combine(dir, "ErrApp", "ErrApp.exe.config"))

            Dim start As New ProcessStartInfo("mono", """" & Path.Combine(dir, "ErrApp.exe") & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
            start.EnvironmentVariables("APPDATA") = dir
            ' MONO_IOMAP=all lets Mono resolve paths written with backslashes or in another letter
            ' case.
            start.EnvironmentVariables("MONO_IOMAP") = "all"
            ' ErrApp.exe lies in the temporary folder, so MONO_PATH points the child at the test's
            ' own output folder to find the assembly holding ErrorForm.
            start.EnvironmentVariables("MONO_PATH") = AppDomain.CurrentDomain.BaseDirectory
            Using app As Process = Process.Start(start)
                ' Output is read asynchronously before the wait, so a full output pipe cannot
                ' stall the child. After 60 seconds the child is killed, and Result waits for the
                ' end of the stream.
                Dim output As Task(Of String) = app.StandardOutput.ReadToEndAsync()
                If Not app.WaitForExit(60000) Then app.Kill()
                Assert.Equal("True", output.Result)
            End Using
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

End Class
