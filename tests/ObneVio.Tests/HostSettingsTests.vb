Imports System.IO
Imports System.Web
Imports ObneVio.XMod
Imports Xunit

''' <summary>
''' Each test writes to a temp file with a unique name and deletes it in Finally, so runs do not see
''' each other's settings.
''' </summary>
Public Class HostSettingsTests

    Private Shared Function TempFile() As String
        Return Path.Combine(Path.GetTempPath(), "obnevio-" & Guid.NewGuid().ToString("N") & ".xml")
    End Function

    ' Neighbouring switches differ, and most differ from their reset value, so a swap or a default shows.
    Private Shared Function SavedSettings(ByVal file As String) As HostSettings
        ' ValidExtensions is given surrounding spaces so that the load can show they are trimmed
        ' to "jpg,gif".
        Dim settings As New HostSettings With {
            .AllowPluginUpload = True, .AllowFormUpload = False, .AllowTemplateUpload = True,
            .AllowSqlScripts = True, .ValidExtensions = "  jpg,gif  ", .PluginsEnabled = False,
            .EnableCustomCtrls = True, .EnableCustomTagCtrls = False, .AllowAdminAccessForms = False,
            .AllowAdminAccessTemplates = True, .AllowAdminAccessCategories = False}
        settings.Save(file)
        Return settings
    End Function

    ''' <summary>
    ''' The expected arrays in these tests index into this exact order of switches.
    ''' </summary>
    Private Shared Function Switches(ByVal s As HostSettings) As Boolean()
        Return {s.AllowPluginUpload, s.AllowFormUpload, s.AllowTemplateUpload, s.PluginsEnabled,
                s.EnableCustomCtrls, s.EnableCustomTagCtrls, s.AllowAdminAccessForms,
                s.AllowAdminAccessTemplates, s.AllowAdminAccessCategories}
    End Function

    ''' <summary>
    ''' The reset state has the upload, plugin and custom-control switches off and the three
    ''' admin-access switches on, with SQL scripts off and no extensions.
    ''' </summary>
    Private Shared Sub AssertReset(ByVal s As HostSettings)
        Assert.Equal({False, False, False, False, False, False, True, True, True}, Switches(s))
        Assert.False(s.AllowSqlScripts)
        Assert.Equal("", s.ValidExtensions)
    End Sub

    <Fact>
    Public Sub SavedSettingsLoadBack()
        Dim file As String = TempFile()
        Try
            Dim saved As HostSettings = SavedSettings(file)
            Dim loaded As New HostSettings(file)
            Assert.Equal(Switches(saved), Switches(loaded))
            Assert.True(loaded.AllowSqlScripts)
            Assert.Equal("jpg,gif", loaded.ValidExtensions)

            ' A file that does not exist and a file that is malformed both leave the reset values,
            ' without throwing.
            AssertReset(New HostSettings(TempFile()))
            IO.File.WriteAllText(file, "<host><upload>")
            AssertReset(New HostSettings(file))

            ' "TRUE" turns its switch on, so case is ignored, while "yes" does not. An explicit
            ' "False" turns off admin access to categories, which is on by default. Missing
            ' elements keep their defaults.
            IO.File.WriteAllText(file, "<host><upload><plugins enabled=""TRUE"" /><forms enabled=""yes"" /></upload>" &
                "<adminaccess><manageforms enabled=""1"" /><managecategories enabled=""False"" /></adminaccess></host>")
            Dim odd As New HostSettings(file)
            Assert.Equal({True, False, False, False, False, False, True, True, False}, Switches(odd))

            ' A plugins element directly under host sets PluginsEnabled instead of
            ' AllowPluginUpload, so the element's position decides which switch it sets.
            IO.File.WriteAllText(file, "<host><plugins enabled=""true"" /></host>")
            Assert.Equal({False, False, False, True, False, False, True, True, True}, Switches(New HostSettings(file)))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub CachedSettingsRestoreTheSwitches()
        Dim file As String = TempFile()
        Try
            SavedSettings(file)
            Dim settings As New HostSettings(file)
            settings.AddToCache("obnevio-host", HttpRuntime.Cache)

            Dim restored As New HostSettings(CType(HttpRuntime.Cache("obnevio-host"), HostSettingsCache))
            ' The cached snapshot restores the switches only; AllowSqlScripts and ValidExtensions
            ' come back at their reset values.
            Assert.Equal(Switches(settings), Switches(restored))
            Assert.False(restored.AllowSqlScripts)
            Assert.Equal("", restored.ValidExtensions)

            ' Settings built without a file cannot be cached: AddToCache throws and stores nothing
            ' under the key.
            Dim unsaved As New HostSettings
            Assert.Throws(Of Exception)(Sub() unsaved.AddToCache("obnevio-none", HttpRuntime.Cache))
            Assert.Null(HttpRuntime.Cache("obnevio-none"))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

End Class
