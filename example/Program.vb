Imports Calrevel.Payments.OrderList

' Builds an order, sends it on as XML, loads it on the receiving side and merges its lines.
Module Program
    ''' <summary>
    ''' The shared Event value means lines differ only by type and quantity, which lets
    ''' CleanRecievedData merge the two tickets on the receiving side.
    ''' </summary>
    Function NewLine(lineType As OrderList.LineType, quantityName As String, quantity As String) As OrderLine
        Dim line As New OrderLine
        line.LineType = lineType
        line("Event") = "Concert"
        line(quantityName) = quantity
        Return line
    End Function

    Sub Main()
        Dim order As New OrderList
        ' The two tickets differ only in seat count, so after the round trip they merge into one
        ' ticket of 2 + 3 = 5 seats.
        order.Add(NewLine(OrderList.LineType.Ticket, "TransT_intNoOfSeats", "2"), "ticket1")
        order.Add(NewLine(OrderList.LineType.Ticket, "TransT_intNoOfSeats", "3"), "ticket2")
        order.Add(NewLine(OrderList.LineType.Item, "TransI_decNoOfItems", "1"), "item1")

        Dim header As New Dictionary(Of String, String) From {{"customer", "C-1001"}}
        ' Header pairs become extra elements of the order header, next to the record count and
        ' time stamp.
        Dim xml As String = order.Serialize(header)
        Console.WriteLine(xml)

        Dim received As New OrderList(xml)
        ' Runs after loading, so lines that match apart from quantity are merged before the lines
        ' are printed.
        received.CleanRecievedData()
        For Each line As OrderLine In received
            ' Tickets store their quantity under the seats name and items under the items name, so
            ' which name is read depends on the line type.
            Dim quantity As String = If(line.LineType = OrderList.LineType.Ticket, line("TransT_intNoOfSeats"), line("TransI_decNoOfItems"))
            Console.WriteLine("{0}: {1}", line.LineType, quantity)
        Next
    End Sub
End Module
