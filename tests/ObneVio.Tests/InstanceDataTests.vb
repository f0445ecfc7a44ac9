Imports ObneVio.XMod
Imports Xunit

Public Class InstanceDataTests

    <Fact>
    Public Sub InstanceXmlLoadsFieldsAndCopies()
        ' The leading whitespace before the root is tolerated. Items that lack a label or a value
        ' are dropped, so only Red and Blue remain. Of the two title elements, the first one is
        ' kept.
        Dim xml As String = "  " & vbCrLf & "<instance><title>Hello</title><colors><items>" &
            "<item><label>Red</label><value>r</value></item><item><label>No value</label></item>" &
            "<item><value>n</value></item><item><label>Blue</label><value>b</value></item>" &
            "</items></colors><title>Second</title><empty /></instance>"
        ' The second argument becomes XModId, as the copy's XModId of 7 shows.
        Dim data As New InstanceData(xml, 7)

        Dim title As InstanceData.InstanceField = data.GetField("title")
        Assert.Equal(InstanceData.InstanceField.FieldType.SingleValue, title.InstanceFieldType)
        Assert.Equal("Hello", title.Values.Item(0).Value)
        Dim colors As InstanceData.InstanceField = data.GetField("colors")
        Assert.Equal(InstanceData.InstanceField.FieldType.MultiValue, colors.InstanceFieldType)
        Assert.Equal({"Red", "Blue"}, colors.Values.Cast(Of InstanceData.ListItem)().Select(Function(i) i.Text))
        Assert.Equal({"r", "b"}, colors.Values.Cast(Of InstanceData.ListItem)().Select(Function(i) i.Value))
        Assert.Equal("", data.GetField("empty").Values.Item(0).Text)
        ' Field names are case-sensitive.
        Assert.Null(data.GetField("Title"))

        Dim reread As New InstanceData(data.InstanceDataXml)
        ' The rewritten XML holds three fields, because the duplicate title was not kept.
        Assert.Equal(3, reread.InstanceFields.Count)
        Assert.Equal("Hello", reread.GetField("title").Values.Item(0).Value)
        Assert.Equal("b", reread.GetField("colors").Values.Item(1).Value)

        data.DateAdded = #1/2/2020#
        data.DateModified = #1/3/2020#
        data.DisplayDate = #1/4/2020#
        data.ExpiryDate = #1/5/2020#
        data.AddUser = 3
        data.UpdateUser = 4
        data.Approved = True
        ' Copy is expected to duplicate values, so changing the copy's title leaves the original's
        ' title unchanged; all the metadata is carried over.
        Dim copy As InstanceData = data.Copy()
        copy.GetField("title").Values.Item(0).Value = "Changed"
        Assert.Equal("Hello", data.GetField("title").Values.Item(0).Value)
        Assert.Equal("Red", copy.GetField("colors").Values.Item(0).Text)
        Assert.Equal({7, 3, 4}, {copy.XModId, copy.AddUser, copy.UpdateUser})
        Assert.Equal({#1/2/2020#, #1/3/2020#, #1/4/2020#, #1/5/2020#},
                     {copy.DateAdded, copy.DateModified, copy.DisplayDate, copy.ExpiryDate})
        Assert.True(copy.Approved)

        ' XML that does not parse gives no fields instead of an exception.
        Assert.Empty(New InstanceData("<instance><title></instance>").InstanceFields)

        ' Comments and bare text under the root are skipped, and Copy rebuilds the XML from the
        ' fields only.
        Dim mixed As New InstanceData("<instance><!-- note -->text<title>T</title></instance>")
        Assert.Equal({"title"}, mixed.InstanceFields.Keys.Cast(Of String)())
        Assert.Equal("<instance><title>T</title></instance>", mixed.Copy().InstanceDataXml)
    End Sub

End Class
