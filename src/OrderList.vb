' Keeps an ordered collection of OrderLine objects, optionally keyed, and converts it to and from
' an XML order document. Serialize writes an orderheader followed by one orderline element per
' line, and LoadFromXML parses that same shape back, replacing the current contents.
' CleanRecievedData folds lines that differ only in quantity into one line per match. The
' ICollection members pass straight through to the underlying Visual Basic Collection.
Imports System.Xml
Imports System.Runtime.InteropServices
<GuidAttribute("E57781AE-5A43-4167-A44A-854C7848D9B6")> _
Public Class OrderList
    Implements System.Collections.ICollection
    ''' <summary>
    ''' Visual Basic Collection holding the lines in insertion order; Add stores each line under a
    ''' string key, while LoadFromXML and CleanRecievedData add lines without one.
    ''' </summary>
    Private mcolOrderLines As Microsoft.VisualBasic.Collection
    '------------------------------------------------------------------------------
    'Constructor
    '------------------------------------------------------------------------------
    Sub New()
        mcolOrderLines = New Microsoft.VisualBasic.Collection
    End Sub

    Sub New(ByVal SerialisedOrderList As String)
        ' Unlike the parameterless constructor, this one relies on LoadFromXML to create the
        ' collection.
        LoadFromXML(SerialisedOrderList)
    End Sub

    Public Sub LoadFromXML(ByVal SerialisedOrderList As String)
        Dim objOrderElement As XmlNode
        Dim objOrderElements As XmlNodeList
        Dim objOrderLineElement As XmlNode
        Dim objXMLDocument As XmlDocument
        Dim objOrderLine As OrderLine
        Dim objStringReader As System.IO.StringReader
        ' Starts a fresh collection so that a load replaces, rather than appends to, the earlier
        ' contents.
        mcolOrderLines = New Microsoft.VisualBasic.Collection
        Try
            objStringReader = New System.IO.StringReader(SerialisedOrderList)
            objXMLDocument = New XmlDocument
            ' With no resolver, the document loads without fetching external resources such as
            ' DTDs.
            objXMLDocument.XmlResolver = Nothing
            objXMLDocument.Load(objStringReader)
            objOrderElements = objXMLDocument.SelectNodes("order/orderline")
            For Each objOrderElement In objOrderElements
                objOrderLine = New OrderLine
                For Each objOrderLineElement In objOrderElement.ChildNodes
                    If objOrderLineElement.Name = "type" Then
                        ' Type text is matched case-insensitively, so "Ticket" from Serialize and
                        ' "TICKET" both work; unrecognised text leaves the default type, Item.
                        Select Case objOrderLineElement.ChildNodes(0).Value.ToUpper
                            Case "ITEM"
                                objOrderLine.LineType = LineType.Item
                            Case "TICKET"
                                objOrderLine.LineType = LineType.Ticket
                            Case "COMPONENT"
                                objOrderLine.LineType = LineType.Component
                        End Select
                    ElseIf objOrderLineElement.Name = "orderlineelement" Then
                        ' The first child holds the name and the second holds the value; an empty
                        ' value element has no text node, so the property is stored as an empty
                        ' string.
                        If Not objOrderLineElement.ChildNodes(1).ChildNodes(0) Is Nothing Then
                            objOrderLine.Properties(objOrderLineElement.ChildNodes(0).ChildNodes(0).Value) = objOrderLineElement.ChildNodes(1).ChildNodes(0).Value
                        Else
                            objOrderLine.Properties(objOrderLineElement.ChildNodes(0).ChildNodes(0).Value) = ""
                        End If

                    ElseIf objOrderLineElement.Name = "linekey" Then
                        objOrderLine.LineCollectionKey = objOrderLineElement.InnerText
                    End If
                Next
                ' Loaded lines are added without a collection key; the linekey text is kept only
                ' on the line itself.
                mcolOrderLines.Add(objOrderLine)
            Next
        Catch ex As Exception
            ' Any parse failure leaves an empty list and writes the error to the console instead
            ' of raising, so callers see zero lines rather than an exception.
            mcolOrderLines = New Microsoft.VisualBasic.Collection
            Console.Write(ex.ToString)
        End Try
    End Sub

    '------------------------------------------------------------------------------
    'Constants
    '------------------------------------------------------------------------------
    Public Enum LineType As Integer
        ''' <summary>
        ''' Serialize writes these as their names, which LoadFromXML maps back, so renaming a member
        ''' changes the XML format.
        ''' </summary>
        Item = 0
        Ticket = 1
        Component = 2
    End Enum

    '------------------------------------------------------------------------------
    'Methods
    '------------------------------------------------------------------------------
    Public Function Serialize(Optional additionalOrderHeaderDetails As Dictionary(Of String, String) = Nothing) As String
        Dim objOrderLine As OrderLine
        Dim objStringWriter As New System.IO.StringWriter
        Dim objXMLWriter As New XmlTextWriter(objStringWriter)
        objXMLWriter.Formatting = Formatting.Indented
        objXMLWriter.Indentation = 2

        objXMLWriter.WriteStartDocument()

        objXMLWriter.WriteStartElement("order")

        objXMLWriter.WriteStartElement("orderheader")
        objXMLWriter.WriteElementString("serializeddatetime", Now.ToString("yyyy/MM/dd HH:mm:ss"))
        objXMLWriter.WriteElementString("numberofrecords", CStr(mcolOrderLines.Count))

        'Write additional header details
        If Not additionalOrderHeaderDetails Is Nothing Then
            If additionalOrderHeaderDetails.Count > 0 Then
                For Each addtlHeaderDetail As KeyValuePair(Of String, String) In additionalOrderHeaderDetails
                    ' Each extra detail becomes an element inside orderheader, named by its key
                    ' and placed after the record count.
                    objXMLWriter.WriteElementString(addtlHeaderDetail.Key, addtlHeaderDetail.Value)
                Next
            End If
        End If

        objXMLWriter.WriteEndElement()

        'If we have zero orderlines then dont bother anymore...
        If mcolOrderLines.Count = 0 Then
            ' An empty list yields an empty string rather than a header-only document.
            Return ""
        End If

        For Each objOrderLine In mcolOrderLines
            objXMLWriter.WriteStartElement("orderline")
            objXMLWriter.WriteElementString("type", objOrderLine.LineType.ToString)
            objXMLWriter.WriteElementString("linekey", objOrderLine.LineCollectionKey)

            objOrderLine.GetOrderLineXML(objXMLWriter)
            objXMLWriter.WriteEndElement()
        Next

        objXMLWriter.WriteEndDocument()
        objXMLWriter.Close()
        Return objStringWriter.ToString
    End Function
    Public Function Add(ByVal OrderLine As OrderLine, ByVal LineKey As String) As Boolean
        Try
            OrderLine.LineCollectionKey = LineKey
            ' Collection.Add throws on a duplicate key, and the method turns that into False; the
            ' line's LineCollectionKey has already been set by then.
            mcolOrderLines.Add(OrderLine, LineKey)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Sub Remove(ByVal Index As String)
        mcolOrderLines.Remove(Index)
    End Sub
    ''' <summary>
    ''' Index is looked up as a collection key, not as a position.
    ''' </summary>
    Public Function Item(ByVal Index As String) As Object
        Return mcolOrderLines.Item(Index)
    End Function
    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return mcolOrderLines.Count
        End Get
    End Property
    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        CType(mcolOrderLines, System.Collections.ICollection).CopyTo(array, index)
    End Sub
    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return CType(mcolOrderLines, System.Collections.ICollection).SyncRoot
        End Get
    End Property
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return mcolOrderLines.GetEnumerator
    End Function

    ''' <summary>
    ''' Merges each line into the first earlier kept line that matches it apart from quantity and
    ''' OrderIndex, adding its seat or item count to that kept line; lines with no match are kept as
    ''' they are. For example, two ticket lines with 2 and 3 seats and otherwise equal properties
    ''' become one line with 5 seats.
    ''' </summary>
    Public Sub CleanRecievedData()
        Dim colCleanedOrderList As New Microsoft.VisualBasic.Collection
        Dim bolCombined As Boolean

        For Each objOrderLine As OrderLine In mcolOrderLines
            bolCombined = False
            For Each objCleanedOrderLine As OrderLine In colCleanedOrderList
                ' The comparison uses the property names of both lines.
                If objOrderLine.EqualsExcludingQuantity(objCleanedOrderLine) Then

                    If objOrderLine.LineType = OrderList.LineType.Item Then
                        ' The kept line object itself is changed, so any other reference to it
                        ' sees the new quantity; the quantity string is converted to a number for
                        ' the call.
                        objCleanedOrderLine.IncrementQuantity(objOrderLine.Properties("TransI_decNoOfItems"))
                    ElseIf objOrderLine.LineType = OrderList.LineType.Ticket Then
                        objCleanedOrderLine.IncrementQuantity(objOrderLine.Properties("TransT_intNoOfSeats"))
                    End If
                    bolCombined = True
                    Exit For
                End If
            Next

            If Not bolCombined Then
                colCleanedOrderList.Add(objOrderLine)
            End If
        Next

        ' The rebuilt collection has no keys, so after cleaning, key lookups through Item and
        ' Remove no longer find any lines.
        mcolOrderLines = colCleanedOrderList
    End Sub

End Class
