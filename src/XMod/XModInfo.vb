Imports System.Text
Imports System.Xml

Namespace XMod
    ''' <summary>
    ''' Holds one XMod entry and converts it to and from an XML element. CreateXmlTag builds the
    ''' element as text, WriteXmlTag emits the same shape through an XmlWriter, and LoadFromXmlNode
    ''' reads it back, with defaults for absent or unparsable attributes.
    ''' </summary>
    Public Class XModInfo

#Region "Constructors"

        ''' <summary>
        ''' Every field keeps its type default: zero, Nothing, Date.MinValue or False.
        ''' </summary>
        Public Sub New()

        End Sub

#End Region


#Region "Private Properties"

        Private _XModId As Integer
        Private _PortalId As Integer
        Private _FormId As Integer
        ''' <summary>
        ''' The writers copy only the part from the first '&lt;' onward. LoadFromXmlNode stores the
        ''' instance element's OuterXml here, or an empty string.
        ''' </summary>
        Private _InstanceData As String
        Private _DateAdded As DateTime
        Private _DateModified As DateTime
        Private _DisplayDate As DateTime
        Private _ExpiryDate As DateTime
        Private _AddUser As Integer
        Private _UpdateUser As Integer
        Private _Approved As Boolean

#End Region

#Region "Public Properties"
        ''' <summary>
        ''' Id of this entry
        ''' </summary>
        ''' <remarks>
        ''' Primary Key
        ''' Auto-increment
        ''' </remarks>
        Public Property XModId As Integer
            Get
                Return _XModId
            End Get
            Set(ByVal value As Integer)
                _XModId = value
            End Set
        End Property

        ''' <summary>
        ''' Portal this entry belongs too
        ''' </summary>
        ''' <remarks>
        ''' Foreign Key
        ''' </remarks>
        Public Property PortalId As Integer
            Get
                Return _PortalId
            End Get
            Set(ByVal value As Integer)
                _PortalId = value
            End Set
        End Property

        ''' <summary>
        ''' Form that is handling this entry
        ''' </summary>
        ''' <remarks>
        ''' Foreign Key
        ''' </remarks>
        Public Property FormId As Integer
            Get
                Return _FormId
            End Get
            Set(ByVal value As Integer)
                _FormId = value
            End Set
        End Property

        ''' <summary>
        ''' Xmod serialized instance data
        ''' </summary>
        Public Property InstanceData As String
            Get
                Return _InstanceData
            End Get
            Set(ByVal value As String)
                _InstanceData = value
            End Set
        End Property

        ''' <summary>
        ''' User Id that last updated this instance
        ''' </summary>
        ''' <remarks>
        ''' Foreign Key
        ''' </remarks>
        Public Property UpdateUser As Integer
            Get
                Return _UpdateUser
            End Get
            Set(ByVal value As Integer)
                _UpdateUser = value
            End Set
        End Property

        ''' <summary>
        ''' User Id that originally created this instance
        ''' </summary>
        ''' <remarks>
        ''' Foreign Key
        ''' </remarks>
        Public Property AddUser As Integer
            Get
                Return _AddUser
            End Get
            Set(ByVal value As Integer)
                _AddUser = value
            End Set
        End Property

        ''' <summary>
        ''' Date/Time last updated
        ''' </summary>
        Public Property DateModified As DateTime
            Get
                Return _DateModified
            End Get
            Set(ByVal value As DateTime)
                _DateModified = value
            End Set
        End Property

        ''' <summary>
        ''' Date/Time originally created
        ''' </summary>
        Public Property DateAdded As DateTime
            Get
                Return _DateAdded
            End Get
            Set(ByVal value As DateTime)
                _DateAdded = value
            End Set
        End Property

        ''' <summary>
        ''' Date/Time this instance will start being displayed
        ''' </summary>
        Public Property DisplayDate As DateTime
            Get
                Return _DisplayDate
            End Get
            Set(ByVal value As DateTime)
                _DisplayDate = value
            End Set
        End Property

        ''' <summary>
        ''' Date/Time this instance will stop being displayed
        ''' </summary>
        Public Property ExpiryDate As DateTime
            Get
                Return _ExpiryDate
            End Get
            Set(ByVal value As DateTime)
                _ExpiryDate = value
            End Set
        End Property

        ''' <summary>
        ''' Has this instance been approved for display
        ''' </summary>
        Public Property Approved As Boolean
            Get
                Return _Approved
            End Get
            Set(ByVal value As Boolean)
                _Approved = value
            End Set
        End Property

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Create a string containing the serialised version of this object
        ''' </summary>
        ''' <param name="TagName">The XML tag name (default="row")</param>
        ''' <returns>A string containing the serialised XML element</returns>
        Public Function CreateXmlTag(Optional ByVal TagName As String = "row") As String
            ' Built as raw text. Attribute values need no escaping because they are numbers or
            ' fixed-pattern dates, but TagName is inserted exactly as given.
            Dim xml As New StringBuilder

            With xml
                .Append("<" & TagName)
                .Append(" xmodid=""" & _XModId & """")
                .Append(" portalid=""" & _PortalId & """")
                .Append(" formid=""" & _FormId & """")
                ' Seconds precision with a literal T and no time zone. LoadFromXmlNode reads this
                ' back through IsDate and CType.
                .Append(" dateadded=""" & _DateAdded.ToString("yyyy-MM-ddTHH:mm:ss") & """")
                .Append(" datemodified=""" & _DateModified.ToString("yyyy-MM-ddTHH:mm:ss") & """")
                .Append(" displaydate=""" & _DisplayDate.ToString("yyyy-MM-ddTHH:mm:ss") & """")
                .Append(" expirydate=""" & _ExpiryDate.ToString("yyyy-MM-ddTHH:mm:ss") & """")
                .Append(" adduser=""" & _AddUser & """")
                .Append(" updateuser=""" & _UpdateUser & """")
                ' IIf returns Object and the chosen string is concatenated, so approved is written
                ' as 1 or 0.
                .Append(" approved=""" & IIf(_Approved, "1", "0") & """")
                .Append(">")
                ' Text before the first '<', such as leading whitespace, is dropped. Data with no
                ' '<' adds nothing and leaves the element empty. The fragment goes in unescaped,
                ' so the whole string parses only if the fragment is well-formed XML.
                If Not _InstanceData Is Nothing AndAlso _InstanceData.IndexOf("<") >= 0 Then
                    .Append(_InstanceData.Substring(_InstanceData.IndexOf("<")))
                End If
                .Append("</" & TagName & ">")
            End With

            Return xml.ToString
        End Function

        ''' <summary>
        ''' Write serialised version of object to given XmlWriter
        ''' </summary>
        ''' <param name="xw">XmlWriter to write to</param>
        Public Sub WriteXmlTag(ByRef xw As XmlWriter, Optional ByVal TagName As String = "row")
            ' Writes the same attributes in the same order as CreateXmlTag, but here the writer
            ' escapes the attribute values.
            With xw
                .WriteStartElement(TagName)
                ' The Integer arguments are converted to String implicitly.
                .WriteAttributeString("xmodid", _XModId)
                .WriteAttributeString("portalid", _PortalId)
                .WriteAttributeString("formid", _FormId)
                .WriteAttributeString("dateadded", _DateAdded.ToString("yyyy-MM-ddTHH:mm:ss"))
                .WriteAttributeString("datemodified", _DateModified.ToString("yyyy-MM-ddTHH:mm:ss"))
                .WriteAttributeString("displaydate", _DisplayDate.ToString("yyyy-MM-ddTHH:mm:ss"))
                .WriteAttributeString("expirydate", _ExpiryDate.ToString("yyyy-MM-ddTHH:mm:ss"))
                .WriteAttributeString("adduser", _AddUser)
                .WriteAttributeString("updateuser", _UpdateUser)
                .WriteAttributeString("approved", IIf(_Approved, "1", "0"))
                If Not _InstanceData Is Nothing AndAlso _InstanceData.IndexOf("<") >= 0 Then
                    ' WriteRaw bypasses the writer's escaping, so the instance fragment goes out
                    ' exactly as stored.
                    .WriteRaw(_InstanceData.Substring(_InstanceData.IndexOf("<")))
                End If
                ' Closes the element opened above, leaving the caller's writer at the depth it had
                ' on entry.
                .WriteEndElement()
            End With
        End Sub

        ''' <summary>
        ''' Read in values from the provided XmlNode
        ''' </summary>
        ''' <param name="node">XmlNode to read from</param>
        Public Sub LoadFromXmlNode(ByVal node As XmlNode)
            With node
                ' An absent or non-numeric id or user attribute becomes -1.
                _XModId = ReadAttributeNodeInteger("xmodid", node, -1)
                _PortalId = ReadAttributeNodeInteger("portalid", node, -1)
                _FormId = ReadAttributeNodeInteger("formid", node, -1)
                ' Absent or unparsable dates fall back per field: Date.MinValue for the two audit
                ' dates, and the #1/1/1800# and #12/31/9999# literals for displaydate and
                ' expirydate.
                _DateAdded = ReadAttributeNodeDateTime("dateadded", node, Date.MinValue)
                _DateModified = ReadAttributeNodeDateTime("datemodified", node, Date.MinValue)
                _DisplayDate = ReadAttributeNodeDateTime("displaydate", node, #1/1/1800#)
                _ExpiryDate = ReadAttributeNodeDateTime("expirydate", node, #12/31/9999#)
                _AddUser = ReadAttributeNodeInteger("adduser", node, -1)
                _UpdateUser = ReadAttributeNodeInteger("updateuser", node, -1)
                ' Only a numeric value that converts to 1 counts as approved. approved="1" or
                ' "1.0" gives True. "true" fails IsNumeric, takes the default 0 and gives False.
                _Approved = IIf(ReadAttributeNodeInteger("approved", node, 0) = 1, True, False)

                ' Finds a direct child element named instance. Its OuterXml starts with
                ' '<instance', so the writers copy it back whole and the element round-trips.
                Dim xmlInstance As XmlNode = node.SelectSingleNode("instance")
                If Not xmlInstance Is Nothing Then
                    _InstanceData = xmlInstance.OuterXml
                Else
                    ' An empty string rather than Nothing; both make the writers emit no body.
                    _InstanceData = ""
                End If
            End With
        End Sub

#End Region


#Region "Protected Methods"

        ''' <summary>
        ''' Returns DefaultValue when either the node or the attribute is missing. An attribute that
        ''' is present but empty returns the empty string.
        ''' </summary>
        Protected Function ReadAttributeNodeString(ByVal AttrName As String, _
                                                           ByVal NodeToRead As XmlNode, _
                                                           Optional ByVal DefaultValue As String = "") As String
            If NodeToRead Is Nothing Then
                'Node does not exist, just use the default value provided
                Return DefaultValue
            Else
                Dim xa_AttributeNode As XmlNode = NodeToRead.Attributes(AttrName)
                If xa_AttributeNode Is Nothing Then
                    Return DefaultValue
                Else
                    Return xa_AttributeNode.Value
                End If
            End If
        End Function

        Protected Function ReadAttributeNodeInteger(ByVal AttrName As String, _
                                                    ByVal NodeToRead As XmlNode, _
                                                    Optional ByVal DefaultValue As Integer = 0) As String
            If NodeToRead Is Nothing Then
                'Node does not exist, just use the default value provided
                Return DefaultValue
            Else
                Dim xa_AttributeNode As XmlNode = NodeToRead.Attributes(AttrName)
                If xa_AttributeNode Is Nothing Then
                    Return DefaultValue
                ElseIf IsNumeric(xa_AttributeNode.Value) = False Then
                    Return DefaultValue
                Else
                    Return CType(xa_AttributeNode.Value, Integer)
                End If
            End If
        End Function

        Protected Function ReadAttributeNodeDateTime(ByVal AttrName As String, _
                                                    ByVal NodeToRead As XmlNode, _
                                                    Optional ByVal DefaultValue As Date = Nothing) As String
            If NodeToRead Is Nothing Then
                'Node does not exist, just use the default value provided
                Return DefaultValue
            Else
                Dim xa_AttributeNode As XmlNode = NodeToRead.Attributes(AttrName)
                If xa_AttributeNode Is Nothing Then
                    Return DefaultValue
                ElseIf IsDate(xa_AttributeNode.Value) = False Then
                    Return DefaultValue
                Else
                    Return CType(xa_AttributeNode.Value, Date)
                End If
            End If
        End Function

#End Region

    End Class
End Namespace
