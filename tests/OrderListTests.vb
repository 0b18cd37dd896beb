Imports Calrevel.Payments.OrderList
Imports Xunit

Public Class OrderListTests
    ''' <summary>
    ''' Takes alternating name and value arguments; a repeated name overwrites the earlier value
    ''' through the line's indexer.
    ''' </summary>
    Private Shared Function NewLine(lineType As OrderList.LineType, ParamArray namesAndValues() As String) As OrderLine
        Dim line As New OrderLine
        line.LineType = lineType
        ' Step 2 pairs each even index with the value that follows it.
        For i As Integer = 0 To namesAndValues.Length - 1 Step 2
            line(namesAndValues(i)) = namesAndValues(i + 1)
        Next
        Return line
    End Function

    ''' <summary>
    ''' Gives one Ticket keyed t1 and one Item keyed i1, in that order, with distinct property names
    ''' for each type.
    ''' </summary>
    Private Shared Function TicketAndItemOrder() As OrderList
        Dim order As New OrderList
        order.Add(NewLine(OrderList.LineType.Ticket, "Event", "Concert", "TransT_intNoOfSeats", "2"), "t1")
        order.Add(NewLine(OrderList.LineType.Item, "Item", "Programme", "TransI_decNoOfItems", "1"), "i1")
        Return order
    End Function

    <Fact>
    Public Sub AddBuildsAnOrderAndRefusesAKeyInUse()
        Dim order As New OrderList
        Dim line As OrderLine = NewLine(OrderList.LineType.Ticket, "Event", "Concert")
        Assert.True(order.Add(line, "t1"))
        ' Add reports a key already in use by returning False instead of replacing the stored
        ' line, so the count stays 1.
        Assert.False(order.Add(NewLine(OrderList.LineType.Item), "t1"))
        Assert.Equal(1, order.Count)
        ' Item returns the very instance that was added, not a copy.
        Assert.Same(line, order.Item("t1"))
    End Sub

    <Fact>
    Public Sub ItemRemoveCountAndForEachFindAndDropLines()
        Dim order As OrderList = TicketAndItemOrder()
        ' Item returns Object, so it must be cast to OrderLine before its indexer can be used.
        Assert.Equal("Programme", CType(order.Item("i1"), OrderLine)("Item"))
        order.Remove("t1")
        Assert.Equal(1, order.Count)
        Dim types As New List(Of OrderList.LineType)
        For Each line As OrderLine In order
            types.Add(line.LineType)
        Next
        ' For Each yields only the lines still present after Remove.
        Assert.Equal({OrderList.LineType.Item}, types)
    End Sub

    <Fact>
    Public Sub SerializeWritesHeaderAndLinesAndNothingForAnEmptyOrder()
        Dim xml As String = TicketAndItemOrder().Serialize(New Dictionary(Of String, String) From {{"customer", "C-1"}})
        Dim doc As New Xml.XmlDocument
        doc.LoadXml(xml)
        ' Serialize stamps the header with a time and a record count; here the count is 2 for two
        ' lines.
        Assert.NotEmpty(doc.SelectSingleNode("order/orderheader/serializeddatetime").InnerText)
        Assert.Equal("2", doc.SelectSingleNode("order/orderheader/numberofrecords").InnerText)
        Assert.Equal("C-1", doc.SelectSingleNode("order/orderheader/customer").InnerText)
        Assert.Equal("Ticket", doc.SelectSingleNode("order/orderline[linekey='t1']/type").InnerText)
        ' Each property is written as an orderlineelement with a name and a value child.
        Assert.Equal("Concert", doc.SelectSingleNode("order/orderline/orderlineelement[name='Event']/value").InnerText)
        ' An order with no lines serializes to an empty string, not to an empty order element.
        Assert.Equal("", New OrderList().Serialize())
    End Sub

    <Fact>
    Public Sub LoadFromXmlReadsWhatSerializeWrote()
        Dim received As New OrderList(TicketAndItemOrder().Serialize())
        Assert.Equal(2, received.Count)
        ' The first line enumerated is the ticket, so loading keeps the order in which lines were
        ' written.
        Dim ticket As OrderLine = received.Cast(Of OrderLine)().First()
        Assert.Equal(OrderList.LineType.Ticket, ticket.LineType)
        Assert.Equal("Concert", ticket("Event"))
        Assert.Equal("2", ticket("TransT_intNoOfSeats"))
        ' Keys survive the round trip and are written again by the received order.
        Assert.Contains("<linekey>t1</linekey>", received.Serialize())
    End Sub

    <Fact>
    Public Sub LoadFromXmlReadsEmptyValuesAndUnknownTypesAndEmptiesOnBadXml()
        Dim order As OrderList = TicketAndItemOrder()
        ' The existing two lines are gone afterwards, so LoadFromXML replaces the contents rather
        ' than adding to them.
        order.LoadFromXML("<order><orderline><type>Voucher</type><linekey>v1</linekey>" &
                          "<orderlineelement><name>Note</name><value /></orderlineelement></orderline></order>")
        Dim line As OrderLine = order.Cast(Of OrderLine)().Single()
        ' An unknown type name such as Voucher is read as Item.
        Assert.Equal(OrderList.LineType.Item, line.LineType)
        Assert.Equal(1, line.PropertyCount())
        ' An empty value element reads back as an empty string.
        Assert.Equal("", line("Note"))
        ' Malformed XML leaves the order empty rather than keeping the previous lines.
        order.LoadFromXML("<order><orderline>")
        Assert.Equal(0, order.Count)
        ' The first line here has a type but no key or elements, and the second has an element
        ' with no value and no type or key; the test expects neither to be loaded.
        order.LoadFromXML("<order><orderline><type>Ticket</type></orderline><orderline><orderlineelement><name>Note</name></orderlineelement></orderline></order>")
        Assert.Equal(0, order.Count)
    End Sub

    <Fact>
    Public Sub CleanRecievedDataMergesMatchingLinesAndKeepsOthers()
        Dim order As New OrderList
        ' Only this Concert ticket and t2 match apart from seats and OrderIndex; t3 names another
        ' event.
        order.Add(NewLine(OrderList.LineType.Ticket, "Event", "Concert", "TransT_intNoOfSeats", "2", "OrderIndex", "1"), "t1")
        order.Add(NewLine(OrderList.LineType.Item, "Item", "Programme", "TransI_decNoOfItems", "1"), "i1")
        order.Add(NewLine(OrderList.LineType.Ticket, "Event", "Concert", "TransT_intNoOfSeats", "3", "OrderIndex", "2"), "t2")
        order.Add(NewLine(OrderList.LineType.Ticket, "Event", "Opera", "TransT_intNoOfSeats", "4"), "t3")
        order.Add(NewLine(OrderList.LineType.Item, "Item", "Programme", "TransI_decNoOfItems", "2"), "i2")
        ' The two Component lines are identical, and only one of them is expected to remain after
        ' cleaning.
        order.Add(NewLine(OrderList.LineType.Component, "Part", "Seat"), "c1")
        order.Add(NewLine(OrderList.LineType.Component, "Part", "Seat"), "c2")
        order.CleanRecievedData()
        Dim lines As List(Of OrderLine) = order.Cast(Of OrderLine)().ToList()
        ' Seven lines become four: t1 with t2, i1 with i2, t3 alone, and a single component.
        Assert.Equal(4, lines.Count)
        ' A missing name reads as an empty string, so joining Event and Item yields whichever is
        ' set, and "" for the component.
        Assert.Equal({"Concert", "Programme", "Opera", ""}, lines.Select(Function(l) l("Event") & l("Item")))
        ' Merged lines keep the position and the OrderIndex of the first match, with seats summed
        ' as 2 + 3 = 5 and items as 1 + 2 = 3.
        Assert.Equal("5", lines(0)("TransT_intNoOfSeats"))
        Assert.Equal("1", lines(0)("OrderIndex"))
        Assert.Equal("3", lines(1)("TransI_decNoOfItems"))
        Assert.Equal("4", lines(2)("TransT_intNoOfSeats"))
        Assert.Equal(OrderList.LineType.Component, lines(3).LineType)
    End Sub

    <Fact>
    Public Sub EqualsComparesTypeAndPropertiesAndExcludingQuantityIgnoresQuantitiesAndOrderIndex()
        Dim line As OrderLine = NewLine(OrderList.LineType.Ticket, "Event", "Concert", "TransT_intNoOfSeats", "2", "OrderIndex", "1")
        Assert.True(line.Equals(NewLine(OrderList.LineType.Ticket, "Event", "Concert", "TransT_intNoOfSeats", "2", "OrderIndex", "1")))
        Dim otherQuantity As OrderLine = NewLine(OrderList.LineType.Ticket, "Event", "Concert", "TransT_intNoOfSeats", "3", "OrderIndex", "2")
        Assert.False(line.Equals(otherQuantity))
        Assert.True(line.EqualsExcludingQuantity(otherQuantity))
        ' The item quantity name is ignored even when written in upper case, so quantities 1 and 2
        ' still compare equal.
        Assert.True(NewLine(OrderList.LineType.Item, "TRANSI_DECNOOFITEMS", "1").EqualsExcludingQuantity(NewLine(OrderList.LineType.Item, "TRANSI_DECNOOFITEMS", "2")))
        Assert.False(line.EqualsExcludingQuantity(NewLine(OrderList.LineType.Ticket, "Event", "Opera", "TransT_intNoOfSeats", "2", "OrderIndex", "1")))
        ' Line type takes part in both comparisons, so a Ticket never equals an Item with the same
        ' properties.
        Assert.False(line.EqualsExcludingQuantity(NewLine(OrderList.LineType.Item, "Event", "Concert", "TransT_intNoOfSeats", "2", "OrderIndex", "1")))
        Assert.False(line.Equals(NewLine(OrderList.LineType.Component, "Event", "Concert", "TransT_intNoOfSeats", "2", "OrderIndex", "1")))
    End Sub

    <Fact>
    Public Sub IncrementQuantityRaisesSeatsOrItemsAndLeavesComponents()
        Dim ticket As OrderLine = NewLine(OrderList.LineType.Ticket, "TransT_intNoOfSeats", "2")
        ' Seats are added as numbers: 2 + 3 = 5.
        ticket.IncrementQuantity(3)
        Assert.Equal("5", ticket("TransT_intNoOfSeats"))
        Dim item As OrderLine = NewLine(OrderList.LineType.Item, "TransI_decNoOfItems", "1.5")
        ' Item quantities keep their fraction: 1.5 + 2 = 3.5.
        item.IncrementQuantity(2)
        Assert.Equal("3.5", item("TransI_decNoOfItems"))
        Dim missing As OrderLine = NewLine(OrderList.LineType.Ticket)
        ' A missing seats property counts as zero, so incrementing by 4 creates it with the value
        ' 4.
        missing.IncrementQuantity(4)
        Assert.Equal("4", missing("TransT_intNoOfSeats"))
        Dim component As OrderLine = NewLine(OrderList.LineType.Component, "TransT_intNoOfSeats", "2")
        component.IncrementQuantity(3)
        Assert.Equal("2", component("TransT_intNoOfSeats"))
        ' A Component is left unchanged and gains no quantity property, so it still has one
        ' property.
        Assert.Equal(1, component.PropertyCount())
    End Sub

    <Fact>
    Public Sub PropertiesReadsMissingNamesAsEmptyAndPropertyCountCountsNames()
        Dim line As OrderLine = NewLine(OrderList.LineType.Ticket, "Event", "Concert", "Event", "Opera", "Venue", "Hall")
        ' Setting a name twice keeps the last value, Opera, and counts the name only once.
        Assert.Equal("Opera", line.Properties("Event"))
        Assert.Equal("", line.Properties("Row"))
        Assert.Equal(2, line.PropertyCount())
    End Sub

    <Fact>
    Public Sub CopyToCopiesTheLinesInOrderAndSyncRootIsNotNothing()
        Dim order As OrderList = TicketAndItemOrder()
        ' The ArrayList constructor copies through the collection interface, so it receives the
        ' lines in their stored order.
        Dim copy As New ArrayList(order)
        Assert.Equal({order.Item("t1"), order.Item("i1")}, copy.ToArray())
        Dim shifted(2) As Object
        ' CopyTo starts writing at the given index, leaving slot 0 of the three-element array as
        ' Nothing.
        order.CopyTo(shifted, 1)
        Assert.Equal({Nothing, order.Item("t1"), order.Item("i1")}, shifted)
        Assert.NotNull(order.SyncRoot)
    End Sub
End Class
