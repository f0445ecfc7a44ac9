' Holds host-wide switches for uploads, plugins, custom controls and admin access, and moves them
' between an XML settings file, this object and the web cache. Load reads the file by XPath and
' Save writes the same element layout back, so the two must change together. AddToCache packs the
' boolean flags into a HostSettingsCache of two bytes, with a dependency on the settings file. The
' HostSettingsCache constructor of HostSettings unpacks those bytes again. Only an instance built
' from a file path can be cached, because AddToCache needs that path for the dependency.
Option Explicit On

Imports System.Xml
Imports System.Web.Caching
Imports DotNetNuke
Imports System.IO
Imports System.Text

Namespace XMod
    Public Class HostSettings
        ''' <summary>
        ''' Upload permissions are read from children of the upload element.
        ''' </summary>
        Private _AllowPluginUpload As Boolean
        Private _AllowFormUpload As Boolean
        Private _AllowTemplateUpload As Boolean
        ''' <summary>
        ''' Read from the top-level plugins element, which is separate from upload/plugins; that one
        ''' sets _AllowPluginUpload.
        ''' </summary>
        Private _EnablePlugins As Boolean
        Private _AllowSqlScripts As Boolean
        ''' <summary>
        ''' Trimmed inner text of upload/extensions, kept as one string with no parsing here.
        ''' </summary>
        Private _ValidExtensions As String
        ''' <summary>
        ''' Set only by the path constructor. AddToCache uses it as the cache dependency and throws
        ''' when it is empty.
        ''' </summary>
        Private _XmlFilePath As String
        Private _EnableCustomCtrls As Boolean
        Private _EnableCustomTagCtrls As Boolean
        ''' <summary>
        ''' Unlike every other flag, the three admin-access flags default to True, both in
        ''' ResetFields and when Load finds no element.
        ''' </summary>
        Private _AllowAdminAccessForms As Boolean
        Private _AllowAdminAccessTemplates As Boolean
        Private _AllowAdminAccessCategories As Boolean

        ''' <summary>
        ''' Not packed into HostSettingsCache, so an instance rebuilt from the cache has an empty
        ''' value here.
        ''' </summary>
        Public Property ValidExtensions() As String
            Get
                Return _ValidExtensions
            End Get
            Set(ByVal value As String)
                _ValidExtensions = value
            End Set
        End Property

        ''' <summary>
        ''' Also left out of HostSettingsCache; a cache-built instance always reports False.
        ''' </summary>
        Public Property AllowSqlScripts() As Boolean
            Get
                Return _AllowSqlScripts
            End Get
            Set(ByVal value As Boolean)
                _AllowSqlScripts = value
            End Set
        End Property

        Public Property AllowPluginUpload() As Boolean
            Get
                Return _AllowPluginUpload
            End Get
            Set(ByVal value As Boolean)
                _AllowPluginUpload = value
            End Set
        End Property

        Public Property AllowFormUpload() As Boolean
            Get
                Return _AllowFormUpload
            End Get
            Set(ByVal value As Boolean)
                _AllowFormUpload = value
            End Set
        End Property

        Public Property AllowTemplateUpload() As Boolean
            Get
                Return _AllowTemplateUpload
            End Get
            Set(ByVal value As Boolean)
                _AllowTemplateUpload = value
            End Set
        End Property
        Public Property PluginsEnabled() As Boolean
            Get
                Return _EnablePlugins
            End Get
            Set(ByVal value As Boolean)
                _EnablePlugins = value
            End Set
        End Property

        Public Property EnableCustomCtrls() As Boolean
            Get
                Return _EnableCustomCtrls
            End Get
            Set(ByVal value As Boolean)
                _EnableCustomCtrls = value
            End Set
        End Property
        Public Property EnableCustomTagCtrls() As Boolean
            Get
                Return _EnableCustomTagCtrls
            End Get
            Set(ByVal value As Boolean)
                _EnableCustomTagCtrls = value
            End Set
        End Property

        Public Property AllowAdminAccessForms() As Boolean
            Get
                Return _AllowAdminAccessForms
            End Get
            Set(ByVal value As Boolean)
                _AllowAdminAccessForms = value
            End Set
        End Property
        Public Property AllowAdminAccessTemplates() As Boolean
            Get
                Return _AllowAdminAccessTemplates
            End Get
            Set(ByVal value As Boolean)
                _AllowAdminAccessTemplates = value
            End Set
        End Property
        Public Property AllowAdminAccessCategories() As Boolean
            Get
                Return _AllowAdminAccessCategories
            End Get
            Set(ByVal value As Boolean)
                _AllowAdminAccessCategories = value
            End Set
        End Property

        ''' <summary>
        ''' ResetFields is not called first, so fields start at the language defaults (False and
        ''' Nothing). Upload and feature flags whose element is missing from the file keep those
        ''' values.
        ''' </summary>
        Public Sub New(ByVal XmlFilePath As String)
            _XmlFilePath = XmlFilePath
            Me.Load(XmlFilePath)
        End Sub

        ''' <summary>
        ''' Rebuilds settings from the packed cache bytes, where each flag is True when its bit is
        ''' set. For example, GlobalFlags 57 (1+8+16+32) gives plugins enabled, all three
        ''' admin-access flags True and both custom-control flags False. _XmlFilePath stays Nothing,
        ''' so AddToCache throws on this instance.
        ''' </summary>
        Public Sub New(ByVal HostStgsCache As ObneVio.XMod.HostSettingsCache)
            ' Gives defaults to AllowSqlScripts and ValidExtensions, which the cache does not
            ' carry.
            Me.ResetFields()
            ' Example: UploadFlags 5 (1 Or 4) sets plugin and template upload and leaves form
            ' upload False.
            _AllowPluginUpload = ((HostStgsCache.UploadFlags And HostSettingsCache.UploadSettings.AllowPluginUpload) <> 0)
            _AllowFormUpload = ((HostStgsCache.UploadFlags And HostSettingsCache.UploadSettings.AllowFormUpload) <> 0)
            _AllowTemplateUpload = ((HostStgsCache.UploadFlags And HostSettingsCache.UploadSettings.AllowTemplateUpload) <> 0)
            _EnablePlugins = ((HostStgsCache.GlobalFlags And HostSettingsCache.GlobalSettings.EnablePlugins) <> 0)
            _EnableCustomCtrls = ((HostStgsCache.GlobalFlags And HostSettingsCache.GlobalSettings.EnableCustomCtrls) <> 0)
            _EnableCustomTagCtrls = ((HostStgsCache.GlobalFlags And HostSettingsCache.GlobalSettings.EnableCustomTagCtrls) <> 0)
            _AllowAdminAccessForms = ((HostStgsCache.GlobalFlags And HostSettingsCache.GlobalSettings.AllowAdminAccessForms) <> 0)
            _AllowAdminAccessTemplates = ((HostStgsCache.GlobalFlags And HostSettingsCache.GlobalSettings.AllowAdminAccessTemplates) <> 0)
            _AllowAdminAccessCategories = ((HostStgsCache.GlobalFlags And HostSettingsCache.GlobalSettings.AllowAdminAccessCategories) <> 0)
        End Sub

        ''' <summary>
        ''' Defaults only, with no file read. No path is ever stored here, so AddToCache throws on
        ''' this instance.
        ''' </summary>
        Public Sub New()
            Me.ResetFields()
        End Sub

        ''' <summary>
        ''' Restrictive defaults: every upload and feature flag is off and there are no extensions,
        ''' but admin access to forms, templates and categories is allowed. _XmlFilePath is not
        ''' touched.
        ''' </summary>
        Private Sub ResetFields()
            _AllowPluginUpload = False
            _AllowFormUpload = False
            _AllowTemplateUpload = False
            _EnablePlugins = False
            _AllowSqlScripts = False
            _ValidExtensions = ""
            _EnableCustomTagCtrls = False
            _EnableCustomCtrls = False
            _AllowAdminAccessForms = True
            _AllowAdminAccessTemplates = True
            _AllowAdminAccessCategories = True
        End Sub

        ''' <summary>
        ''' Reads settings from the file but does not store XmlFilePath. If the file cannot be read
        ''' or parsed, every field goes back to the ResetFields defaults. Otherwise each element
        ''' found updates its field. Missing upload and feature elements leave their field as it
        ''' was, while missing admin-access elements set True.
        ''' </summary>
        Public Sub Load(ByVal XmlFilePath As String)
            Dim valueNode As XmlNode
            Dim settingsDoc As XmlDocument = New XmlDocument()
            ' With no resolver, external DTDs and entities referenced by the file are not fetched.
            settingsDoc.XmlResolver = Nothing
            Try
                settingsDoc.Load(XmlFilePath)
            Catch ex As Exception
                ' Any load error, such as a missing file or malformed XML, falls back to defaults
                ' and is not passed to the caller.
                Me.ResetFields()
                Return
            End Try
            Dim rootNode As XmlNode = settingsDoc.DocumentElement
            ' XPath paths are relative to the document element, and the root's own name is never
            ' checked.
            Dim uploadNode As XmlNode = rootNode.SelectSingleNode("upload")
            ' A missing upload element is swapped for a new, detached, empty element. The lookups
            ' below then find nothing, and the upload fields keep their values instead of failing
            ' on Nothing.
            If uploadNode Is Nothing Then uploadNode = settingsDoc.CreateElement("upload")
            'Upload Settings
            valueNode = uploadNode.SelectSingleNode("plugins")
            If Not valueNode Is Nothing Then
                Try
                    ' A missing or unrecognised enabled value yields the default False; for
                    ' example, enabled="yes" gives False.
                    _AllowPluginUpload = ReadAttributeBoolean(valueNode, "enabled", False)
                Catch ex As Exception
                    _AllowPluginUpload = False
                End Try
            End If
            'Allowforms
            valueNode = uploadNode.SelectSingleNode("forms")
            If Not valueNode Is Nothing Then
                Try
                    _AllowFormUpload = ReadAttributeBoolean(valueNode, "enabled", False)
                Catch ex As Exception
                    _AllowFormUpload = False
                End Try
            End If
            'Allowtemplates
            valueNode = uploadNode.SelectSingleNode("templates")
            If Not valueNode Is Nothing Then
                Try
                    _AllowTemplateUpload = ReadAttributeBoolean(valueNode, "enabled", False)
                Catch ex As Exception
                    _AllowTemplateUpload = False
                End Try
            End If
            'AllowSqlScripts
            valueNode = uploadNode.SelectSingleNode("sqlscripts")
            If Not valueNode Is Nothing Then
                Try
                    _AllowSqlScripts = ReadAttributeBoolean(valueNode, "enabled", False)
                Catch ex As Exception
                    _AllowSqlScripts = False
                End Try
            End If
            'ValidExtensions
            valueNode = uploadNode.SelectSingleNode("extensions")
            If Not valueNode Is Nothing Then
                Try
                    ' The whole inner text is kept as one string, with surrounding whitespace
                    ' removed.
                    _ValidExtensions = valueNode.InnerText.Trim()
                Catch ex As Exception
                    _ValidExtensions = ""
                End Try
            End If

            ' Global Settings
            'Plugins
            valueNode = rootNode.SelectSingleNode("plugins")
            If Not valueNode Is Nothing Then
                Try
                    ' This is the host-level plugins element, not the upload/plugins one read
                    ' above.
                    _EnablePlugins = ReadAttributeBoolean(valueNode, "enabled", False)
                Catch ex As Exception
                    _EnablePlugins = False
                End Try
            End If


            'Custom Controls
            valueNode = rootNode.SelectSingleNode("customcontrols")
            If Not valueNode Is Nothing Then
                Try
                    ' Uses the same rule: only a case-insensitive "true" turns the flag on.
                    _EnableCustomCtrls = ReadAttributeBoolean(valueNode, "enabled", False)
                Catch ex As Exception
                    _EnableCustomCtrls = False
                End Try
            End If

            'Custom Tags for Processed Text Fields
            valueNode = rootNode.SelectSingleNode("customtags")
            If Not valueNode Is Nothing Then
                Try
                    _EnableCustomTagCtrls = ReadAttributeBoolean(valueNode, "enabled", False)
                Catch ex As Exception
                    _EnableCustomTagCtrls = False
                End Try
            End If

            'Admin Access
            'Forms
            valueNode = rootNode.SelectSingleNode("adminaccess/manageforms")
            ' Admin-access flags default to True. A missing element, missing attribute or
            ' unrecognised value all allow access; only an explicit false denies it.
            If Not valueNode Is Nothing Then
                Try
                    _AllowAdminAccessForms = ReadAttributeBoolean(valueNode, "enabled", True)
                Catch ex As Exception
                    _AllowAdminAccessForms = True
                End Try
            Else
                _AllowAdminAccessForms = True
            End If
            'Templates
            valueNode = rootNode.SelectSingleNode("adminaccess/managetemplates")
            If Not valueNode Is Nothing Then
                Try
                    _AllowAdminAccessTemplates = ReadAttributeBoolean(valueNode, "enabled", True)
                Catch ex As Exception
                    _AllowAdminAccessTemplates = True
                End Try
            Else
                _AllowAdminAccessTemplates = True
            End If
            'Categories
            valueNode = rootNode.SelectSingleNode("adminaccess/managecategories")
            If Not valueNode Is Nothing Then
                Try
                    _AllowAdminAccessCategories = ReadAttributeBoolean(valueNode, "enabled", True)
                Catch ex As Exception
                    _AllowAdminAccessCategories = True
                End Try
            Else
                _AllowAdminAccessCategories = True
            End If

        End Sub

        ''' <summary>
        ''' Writes every field to XmlFilePath in the layout Load reads, overwriting the file. The
        ''' XML is built in memory first, then reparsed and saved through XmlDocument.
        ''' </summary>
        Public Sub Save(ByVal XmlFilePath As String)
            Dim bytes() As Byte
            Dim ms As MemoryStream
            Dim encoding As UTF8Encoding

            Dim Content As String
            Dim sw As StreamWriter
            Dim xWriter As XmlTextWriter
            ms = New MemoryStream
            ' Encoding.UTF8 makes the StreamWriter emit a UTF-8 byte order mark at the start of
            ' the stream.
            sw = New StreamWriter(ms, System.Text.Encoding.UTF8)
            xWriter = New XmlTextWriter(sw)
            xWriter.Formatting = Formatting.Indented
            xWriter.WriteStartDocument()

            ' Load accepts any root name, so "host" only needs to stay the document element.
            xWriter.WriteStartElement("host")
            xWriter.WriteStartElement("upload")

            xWriter.WriteStartElement("plugins")
            ' Written as lowercase true or false, which ReadAttributeBoolean matches
            ' case-insensitively.
            xWriter.WriteAttributeString("enabled", CStr(IIf(_AllowPluginUpload, "true", "false")))
            xWriter.WriteEndElement()

            xWriter.WriteStartElement("forms")
            xWriter.WriteAttributeString("enabled", CStr(IIf(_AllowFormUpload, "true", "false")))
            xWriter.WriteEndElement()

            xWriter.WriteStartElement("templates")
            xWriter.WriteAttributeString("enabled", CStr(IIf(_AllowTemplateUpload, "true", "false")))
            xWriter.WriteEndElement()

            xWriter.WriteStartElement("sqlscripts")
            xWriter.WriteAttributeString("enabled", CStr(IIf(_AllowSqlScripts, "true", "false")))
            xWriter.WriteEndElement()

            ' Written as element text, matching the InnerText that Load reads.
            xWriter.WriteElementString("extensions", _ValidExtensions)

            xWriter.WriteEndElement()   '    End of 'upload' Tag

            ' This second plugins element sits at host level, and Load reads it for
            ' _EnablePlugins. The one inside upload holds the upload permission.
            xWriter.WriteStartElement("plugins")
            xWriter.WriteAttributeString("enabled", CStr(IIf(_EnablePlugins, "true", "false")))
            xWriter.WriteEndElement()

            xWriter.WriteStartElement("customcontrols")
            xWriter.WriteAttributeString("enabled", CStr(IIf(_EnableCustomCtrls, "true", "false")))
            xWriter.WriteEndElement()

            xWriter.WriteStartElement("customtags")
            xWriter.WriteAttributeString("enabled", CStr(IIf(_EnableCustomTagCtrls, "true", "false")))
            xWriter.WriteEndElement()       '    End of 'CustomTags' Tag

            ' Nested under adminaccess to match the adminaccess/... paths that Load queries.
            xWriter.WriteStartElement("adminaccess")
            xWriter.WriteStartElement("manageforms")
            xWriter.WriteAttributeString("enabled", CStr(IIf(_AllowAdminAccessForms, "true", "false")))
            xWriter.WriteEndElement()       '    End of 'manageforms' Tag
            xWriter.WriteStartElement("managetemplates")
            xWriter.WriteAttributeString("enabled", CStr(IIf(_AllowAdminAccessTemplates, "true", "false")))
            xWriter.WriteEndElement()       '    End of 'managetemplates' Tag
            xWriter.WriteStartElement("managecategories")
            xWriter.WriteAttributeString("enabled", CStr(IIf(_AllowAdminAccessCategories, "true", "false")))
            xWriter.WriteEndElement()       '    End of 'managecategories' Tag
            xWriter.WriteEndElement()       '    End of 'adminaccess' Tag
            xWriter.WriteEndElement()       '    End of 'host' Tag

            ' Closing the StreamWriter flushes its buffered text into ms, and MemoryStream.ToArray
            ' still works after the stream is closed.
            sw.Close()
            bytes = ms.ToArray()
            encoding = New UTF8Encoding()

            ' The decoded text begins with the byte order mark as a character.
            Content = encoding.GetChars(bytes)
            Dim doc As New XmlDocument()
            ' Cutting at the first '<' removes that leading mark and anything else before the XML
            ' declaration.
            doc.LoadXml(Content.Substring(Content.IndexOf("<")))
            doc.Save(XmlFilePath)

        End Sub

        ''' <summary>
        ''' Stores a packed copy of the flags under CacheKey, replacing any existing entry. The
        ''' CacheDependency on the settings file evicts the entry when that file changes. Throws
        ''' unless this instance was built from a non-empty file path.
        ''' </summary>
        Public Sub AddToCache(ByVal CacheKey As String, ByRef Cache As System.Web.Caching.Cache)
            If Not _XmlFilePath Is Nothing AndAlso _XmlFilePath.Length > 0 Then
                ' Only the nine booleans go in; AllowSqlScripts and ValidExtensions are not
                ' cached. The argument order must match the HostSettingsCache constructor's
                ' parameters.
                Dim objHostSettingsCache As New HostSettingsCache(_AllowPluginUpload, _AllowFormUpload, _AllowTemplateUpload, _EnablePlugins, _EnableCustomCtrls, _EnableCustomTagCtrls, _AllowAdminAccessForms, _AllowAdminAccessTemplates, _AllowAdminAccessCategories)
                If Not Cache.Item(CacheKey) Is Nothing Then
                    Cache.Remove(CacheKey)
                End If
                Cache.Insert(CacheKey, objHostSettingsCache, New CacheDependency(_XmlFilePath))
            Else
                ' Reached for instances from the parameterless or cache constructors, which never
                ' set _XmlFilePath.
                Throw New Exception("Cannot add XMod HostSettings to Cache. Settings File Dependency is empty.")
            End If
        End Sub

        ''' <summary>
        ''' Matching is case-insensitive: "True" and "TRUE" give True, and "False" gives False. A
        ''' missing node, a missing attribute, or any other text such as "1" gives DefaultVal.
        ''' </summary>
        Private Function ReadAttributeBoolean(ByVal ElementNode As XmlNode, ByVal AttrName As String, ByVal DefaultVal As Boolean) As Boolean
            If ElementNode Is Nothing Then Return DefaultVal
            'Read Attribute value and convert into boolean
            Dim attrNode As XmlNode = ElementNode.Attributes(AttrName)
            If attrNode Is Nothing Then
                Return DefaultVal
            Else
                ' ToLower makes the comparison ignore case.
                If attrNode.Value.ToLower = "false" Then
                    Return False
                ElseIf attrNode.Value.ToLower = "true" Then
                    Return True
                Else        'Bad attribute values, Return DefaultVal
                    Return DefaultVal
                End If
            End If
        End Function

    End Class

    ''' <summary>
    ''' Compact form of the HostSettings flags for the web cache. Three upload bits go in
    ''' UploadFlags and six feature bits in GlobalFlags, and the HostSettings cache constructor
    ''' decodes them with the same enum values.
    ''' </summary>
    Public Class HostSettingsCache
        Private _UploadFlags As Byte
        Public ReadOnly Property UploadFlags() As Byte
            Get
                Return _UploadFlags
            End Get
        End Property
        Private _GlobalFlags As Byte
        Public ReadOnly Property GlobalFlags() As Byte
            Get
                Return _GlobalFlags
            End Get
        End Property

        ''' <summary>
        ''' Each setting is one bit, so settings combine with Or and are tested with And.
        ''' </summary>
        Public Enum UploadSettings
            AllowPluginUpload = 1
            AllowFormUpload = 2
            AllowTemplateUpload = 4
        End Enum

        ''' <summary>
        ''' EnableCustomTagCtrls is 2 and EnableCustomCtrls is 4, the reverse of the constructor's
        ''' parameter order. Both encoding and decoding go through these enum names, so the mapping
        ''' stays consistent.
        ''' </summary>
        Public Enum GlobalSettings
            EnablePlugins = 1
            EnableCustomTagCtrls = 2
            EnableCustomCtrls = 4
            AllowAdminAccessForms = 8
            AllowAdminAccessTemplates = 16
            AllowAdminAccessCategories = 32
        End Enum

        ''' <summary>
        ''' Example: plugin and template upload allowed gives UploadFlags 1 Or 4 = 5. Plugins
        ''' enabled plus all three admin-access flags gives GlobalFlags 1+8+16+32 = 57. The largest
        ''' possible values, 7 and 63, fit in a Byte.
        ''' </summary>
        Public Sub New(ByVal AllowPluginUpload As Boolean, ByVal AllowFormUpload As Boolean, ByVal AllowTemplateUpload As Boolean, ByVal EnablePlugins As Boolean, ByVal EnableCustomCtrls As Boolean, ByVal EnableCustomTagCtrls As Boolean, ByVal AllowAdminAccessForms As Boolean, ByVal AllowAdminAccessTemplates As Boolean, ByVal AllowAdminAccessCategories As Boolean)
            Dim tempUploadFlags As Byte = 0
            Dim tempGlobalFlags As Byte
            If AllowPluginUpload Then
                tempUploadFlags = tempUploadFlags Or UploadSettings.AllowPluginUpload
            End If
            If AllowFormUpload Then
                tempUploadFlags = tempUploadFlags Or UploadSettings.AllowFormUpload
            End If
            If AllowTemplateUpload Then
                tempUploadFlags = tempUploadFlags Or UploadSettings.AllowTemplateUpload
            End If
            tempGlobalFlags = 0
            If EnablePlugins Then tempGlobalFlags = tempGlobalFlags Or GlobalSettings.EnablePlugins
            If EnableCustomCtrls Then tempGlobalFlags = tempGlobalFlags Or GlobalSettings.EnableCustomCtrls
            If EnableCustomTagCtrls Then tempGlobalFlags = tempGlobalFlags Or GlobalSettings.EnableCustomTagCtrls
            If AllowAdminAccessForms Then tempGlobalFlags = tempGlobalFlags Or GlobalSettings.AllowAdminAccessForms
            If AllowAdminAccessTemplates Then tempGlobalFlags = tempGlobalFlags Or GlobalSettings.AllowAdminAccessTemplates
            If AllowAdminAccessCategories Then tempGlobalFlags = tempGlobalFlags Or GlobalSettings.AllowAdminAccessCategories
            ' Both fields are assigned once, after all bits are gathered in locals.
            _UploadFlags = tempUploadFlags
            _GlobalFlags = tempGlobalFlags
        End Sub
    End Class
End Namespace
