Imports System.Xml
Imports ObneVio.Xml.UtilityFunctions

Namespace XMod

  ' Base class for an instance of a single row of data
  <Serializable()> _
  Public Class InstanceData

    ''' <summary>
    ''' Keyed by field name using the default case-sensitive string comparison. The key matches the
    ''' InstanceField's Name.
    ''' </summary>
    Private _InstanceFields As Hashtable = New Hashtable
    Private _XModId As Integer
    Private _DateAdded As DateTime
    Private _DateModified As DateTime
    Private _DisplayDate As DateTime
    Private _ExpiryDate As DateTime
    Private _AddUser As Integer
    Private _UpdateUser As Integer
    Private _Approved As Boolean

#Region "Properties"

    ' Properties
    Public Property UpdateUser() As Integer
      Get
        Return _UpdateUser
      End Get
      Set(ByVal Value As Integer)
        _UpdateUser = Value
      End Set
    End Property

    Public Property AddUser() As Integer
      Get
        Return _AddUser
      End Get
      Set(ByVal Value As Integer)
        _AddUser = Value
      End Set
    End Property

    Public Property DateModified() As DateTime
      Get
        Return _DateModified
      End Get
      Set(ByVal Value As DateTime)
        _DateModified = Value
      End Set
    End Property

    Public Property DateAdded() As DateTime
      Get
        Return _DateAdded
      End Get
      Set(ByVal Value As DateTime)
        _DateAdded = Value
      End Set
    End Property


    Public Property DisplayDate() As DateTime
      Get
        Return _DisplayDate
      End Get
      Set(ByVal Value As DateTime)
        _DisplayDate = Value
      End Set
    End Property

    Public Property ExpiryDate() As DateTime
      Get
        Return _ExpiryDate
      End Get
      Set(ByVal Value As DateTime)
        _ExpiryDate = Value
      End Set
    End Property

    Public Property XModId() As Integer
      Get
        Return _XModId
      End Get
      Set(ByVal Value As Integer)
        _XModId = Value
      End Set
    End Property

    Public Property Approved() As Boolean
      Get
        Return _Approved
      End Get
      Set(ByVal Value As Boolean)
        _Approved = Value
      End Set
    End Property

    Public ReadOnly Property InstanceDataXml() As String
      ' Returns XML in the format:
      ' <instance>
      '  <field></field>  <--Single-value property
      '  <field><items><item><label></label><value></value></item></items></field> <--Multi-value property
      ' </instance>
      Get
        ' Create docment and elements
        Dim xd As New XmlDocument
        Dim xdDeclaration As XmlDeclaration = xd.CreateXmlDeclaration("1.0", "utf-8", Nothing)
        ' Only the root element's OuterXml is returned, so the declaration never appears in the
        ' resulting string.
        Dim xeInstance As XmlElement = xd.CreateElement("instance")

        ' Add to document
        xd.InsertBefore(xdDeclaration, xd.DocumentElement)
        xd.AppendChild(xeInstance)

        ' Process each field
        Dim m_f As InstanceData.InstanceField
        Dim xeField, xeItems, xeItem, xeLabel, xeValue As XmlElement
        Dim m_i As InstanceData.ListItem
        ' Hashtable enumeration order is not insertion order, so fields may be written in a
        ' different order than they were loaded.
        For Each m_f In InstanceFields.Values

          ' Create a element for the field <field>
          ' Create nested <items>, <item> and <label> and <value> elements for multi-value columns 
          xeField = xd.CreateElement(m_f.Name)
          xeInstance.AppendChild(xeField)
          ' A single-value field with no values falls through to this branch and is written as an
          ' empty items element. When that XML is loaded again, the field comes back as
          ' multi-value.
          If m_f.InstanceFieldType = InstanceData.InstanceField.FieldType.SingleValue AndAlso m_f.Values.Count > 0 Then

            ' Handle single-value fields
            xeField.InnerText = m_f.Values(0).Value

          Else

            ' Handle multi-value fields
            xeItems = xd.CreateElement("items")
            xeField.AppendChild(xeItems)
            For Each m_i In m_f.Values

              xeItem = xd.CreateElement("item")
              xeLabel = xd.CreateElement("label")
              xeValue = xd.CreateElement("value")
              xeLabel.InnerText = m_i.Text
              xeValue.InnerText = m_i.Value
              xeItem.AppendChild(xeLabel)
              xeItem.AppendChild(xeValue)
              xeItems.AppendChild(xeItem)

            Next

          End If

        Next

        ' Convert to string and return
        Return xeInstance.OuterXml

      End Get
    End Property

    ''' <summary>
    ''' This is the live table, not a copy, so changes made by callers alter this instance.
    ''' </summary>
    Public ReadOnly Property InstanceFields() As Hashtable
      Get
        Return _InstanceFields
      End Get
    End Property

#End Region

#Region "Public Methods"

    Public Sub New(ByVal InputXml As String, Optional ByVal XModId As Integer = -1)
      ' Creates an instance from the supplied XML.
      ' Use the ImportXsl function to generate XML from a raw RSS or RDF file so then that raw
      ' XML can be fed to this function

      ' Set instance variables
      _XModId = XModId

      ' Import XML
      Try
        ' Any failure while parsing or loading is swallowed, so bad XML gives an instance with no
        ' fields rather than an error.
        Dim xd As XmlDocument = GetXmlDocFromString(InputXml)
        LoadFromXmlDoc(xd)
      Catch
      End Try

    End Sub

    ''' <summary>
    ''' Unlike the string overload, this does not catch exceptions; a Nothing document throws here.
    ''' </summary>
    Public Sub New(ByVal xd As XmlDocument, Optional ByVal XModId As Integer = -1)
      ' Creates an instance from the supplied XML.
      ' Use the ImportXsl function to generate XML from a raw RSS or RDF file so then that raw
      ' XML can be fed to this function

      ' Set instance variables
      _XModId = XModId

      ' Import XML
      LoadFromXmlDoc(xd)

    End Sub

    Private Sub LoadFromXmlDoc(ByVal xd As XmlDocument)
      ' Loads the instance data from the supplied XML formatted as follows: XmlDoc
      ' <instance>
      '  <field></field>  <--Single-value property
      '  <field><items><item><label></label><value></value></item></items></field> <--Multi-value property
      ' </instance>

      ' Load the instance node
      Dim xn As XmlNode = xd.SelectSingleNode("/instance")

      ' Clear field collection
      _InstanceFields.Clear()

      ' Load each field; for each field process each of its values
      If Not xn Is Nothing _
          AndAlso xn.HasChildNodes Then

        ' Init step varaiables
        Dim xnField As XmlNode
        Dim m_f As InstanceData.InstanceField
        Dim m_i As InstanceData.ListItem

        ' Only element children are read; comments and text are skipped. When names repeat, the
        ' first field is kept and later ones are skipped.
        For Each xnField In xn.ChildNodes
          If xnField.NodeType <> XmlNodeType.Element Then Continue For

          ' Init field
          m_f = New InstanceData.InstanceField

          ' Single value fields have not <items> node
          If xnField.SelectSingleNode("items") Is Nothing Then

            ' Single value fields will always have one item except in the extreme case of
            ' completely empty elements like <pubdate />
            m_f.InstanceFieldType = InstanceData.InstanceField.FieldType.SingleValue
            m_f.Name = xnField.Name

            ' Create the value item
            m_i = New InstanceData.ListItem
            ' An empty element still gets one empty item, so a loaded single-value field always
            ' has exactly one value.
            If Not xnField.InnerText Is Nothing AndAlso xnField.InnerText.Length > 0 Then
              m_i.Text = xnField.InnerText
              m_i.Value = m_i.Text
            Else
              m_i.Text = ""
              m_i.Value = ""
            End If

            ' Add it to the collection
            m_f.Values.Add(m_i)

            ' Add field if not already present
            If Not _InstanceFields.ContainsKey(m_f.Name) Then _InstanceFields.Add(m_f.Name, m_f)

          Else

            ' Multi-value fields will have a <items> nested element
            m_f.InstanceFieldType = InstanceData.InstanceField.FieldType.MultiValue
            m_f.Name = xnField.Name

            ' Load multiple values
            ' <items><item></item><item></item></items>
            ' Init step variables
            Dim xnLabel, xnValue As XmlNode
            Dim xnItem As XmlNode
            For Each xnItem In xnField.SelectNodes("items/item")

              ' Load the Text and Value from the item
              xnLabel = xnItem.SelectSingleNode("label")
              xnValue = xnItem.SelectSingleNode("value")
              ' An item missing either its label or its value is dropped without notice.
              If Not xnLabel Is Nothing AndAlso Not xnValue Is Nothing Then
                m_i = New InstanceData.ListItem
                m_i.Text = xnLabel.InnerText
                m_i.Value = xnValue.InnerText
                m_f.Values.Add(m_i)
              End If

            Next

            ' Add field if not already present
            If Not _InstanceFields.ContainsKey(m_f.Name) Then _InstanceFields.Add(m_f.Name, m_f)

          End If

        Next

      End If

    End Sub

    ''' <summary>
    ''' The lookup is case-sensitive, so "Title" and "title" are different fields.
    ''' </summary>
    Public Function GetField(ByVal FieldName As String) As InstanceField
      ' Returns the InstanceField matching the name; if no match, return nothing
      If _InstanceFields.ContainsKey(FieldName) Then Return CType(_InstanceFields(FieldName), InstanceData.InstanceField)
      Return Nothing
    End Function

    ''' <summary>
    ''' The copy is rebuilt from InstanceDataXml, so it shares no field objects with this instance.
    ''' The round trip also applies the XML rules, for example an empty single-value field becoming
    ''' multi-value. The dates, users and Approved are not in the XML, so they are copied by hand
    ''' below.
    ''' </summary>
    Public Function Copy() As InstanceData
      ' Returns a full copy of this instance
      Dim i As InstanceData = New InstanceData(InstanceDataXml, XModId)
      i._DateAdded = _DateAdded
      i._DateModified = _DateModified
      i._DisplayDate = _DisplayDate
      i._ExpiryDate = _ExpiryDate
      i._AddUser = _AddUser
      i._UpdateUser = _UpdateUser
      i._Approved = _Approved
      Return i
    End Function

#End Region

#Region "Helper Classes"

    <Serializable()> _
    Public Class InstanceFieldListItemCollection
      Inherits ArrayList
      Public Function Add(ByVal NewItem As ListItem) As Integer
        Return MyBase.Add(NewItem)
      End Function
      Public Function Item(ByVal index As Integer) As ListItem
        Return CType(MyBase.Item(index), ListItem)
      End Function
    End Class

    <Serializable()> _
    Public Class InstanceField
      Public Property Name As String
      Public Property Values As InstanceFieldListItemCollection = New InstanceFieldListItemCollection
      Public Property InstanceFieldType As InstanceField.FieldType
      Public Enum FieldType As Short
        SingleValue = 1
        MultiValue = 2
      End Enum
    End Class

    ' Supporting class to allow the use of a List (array) or instance properties
    <Serializable()> _
    Public Class ListItem
      Public Text As String
      Public Value As String
      Public Sub New()
        Text = ""
        Value = ""
      End Sub
      Public Sub New(ByVal Text As String, ByVal Value As String)
        Me.Text = Text
        Me.Value = Value
      End Sub
    End Class

#End Region

  End Class

End Namespace
