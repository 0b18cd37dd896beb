' Holds one line of an order as a line type plus a set of named string properties, along with a
' key that the owning OrderList assigns. A property that was never set reads as an empty string,
' and the first write to a name adds it. OrderList serialises each line through GetOrderLineXML.
' When cleaning received data, it merges lines that match under EqualsExcludingQuantity by calling
' IncrementQuantity on the line it keeps.
Imports System.Xml
Imports System.Runtime.InteropServices
<GuidAttribute("3DCAFBDA-4453-455f-882A-89863E52766B")> _
Public Class OrderLine
    '------------------------------------------------------------------------------
    'Property Declarations
    '------------------------------------------------------------------------------
    Private mintLineType As OrderList.LineType
    ''' <summary>
    ''' Key under which the owning OrderList stored this line; it stays empty until Add or
    ''' LoadFromXML sets it.
    ''' </summary>
    Private mstrLineCollectionKey As String
    ''' <summary>
    ''' Property values keyed by name; Hashtable keys are case-sensitive, so "Qty" and "QTY" would
    ''' be separate entries.
    ''' </summary>
    Private mhshProperties As New Hashtable

    '------------------------------------------------------------------------------
    'Constructor
    '------------------------------------------------------------------------------
    Public Sub New()
        mstrLineCollectionKey = ""
    End Sub

    '------------------------------------------------------------------------------
    'Methods
    '------------------------------------------------------------------------------
    Friend Property LineCollectionKey() As String
        Get
            Return mstrLineCollectionKey
        End Get
        Set(ByVal Value As String)
            mstrLineCollectionKey = Value
        End Set
    End Property

    'Method to write Orderline Elements to XML
    Friend Sub GetOrderLineXML(ByVal Writer As XmlTextWriter)
        Dim strPropertyName As Object
        ' Writes one orderlineelement per entry, each with name and value children, which is the
        ' shape LoadFromXML reads back; entries come out in Hashtable order, not the order they
        ' were set.
        For Each strPropertyName In mhshProperties.Keys
            Writer.WriteStartElement("orderlineelement")
            Writer.WriteElementString("name", strPropertyName.ToString)
            Writer.WriteElementString("value", mhshProperties(strPropertyName).ToString)
            Writer.WriteEndElement()
        Next
    End Sub

    'Property for Linetype
    Public Property LineType() As OrderList.LineType
        Get
            Return mintLineType
        End Get
        Set(ByVal Value As OrderList.LineType)
            mintLineType = Value
        End Set
    End Property

    'Property for Properties
    Default Public Property Properties(ByVal Name As String) As String
        Get
            ' A missing name reads as an empty string rather than raising, so callers cannot tell
            ' an absent property from one set to "".
            If mhshProperties.ContainsKey(Name) Then
                Return mhshProperties(Name)
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            If mhshProperties.ContainsKey(Name) Then
                mhshProperties(Name) = Value
            Else
                mhshProperties.Add(Name, Value)
            End If
        End Set
    End Property

    'Returns Number of properties
    Public Function PropertyCount() As Integer
        Return mhshProperties.Count
    End Function

    Public Function Equals(ByVal OtherOrderLine As OrderLine) As Boolean
        Dim strProperty As String
        Dim strValue As String

        ' Lines of different types never match, whatever their properties.
        If OtherOrderLine.LineType <> Me.LineType Then
            Return False
        End If

        ' The names of both lines are checked, and a name absent from one line reads as ""
        ' there.
        For Each strProperty In Me.mhshProperties.Keys.Cast(Of String).Union(OtherOrderLine.mhshProperties.Keys.Cast(Of String))
            strValue = Me.mhshProperties.Item(strProperty)
            If OtherOrderLine(strProperty) <> strValue Then
                Return False
            End If
        Next

        Return True

    End Function

    Public Function EqualsExcludingQuantity(ByVal OtherOrderLine As OrderLine) As Boolean
        Dim strProperty As String
        Dim strValue As String
        If OtherOrderLine.LineType <> Me.LineType Then
            Return False
        End If

        For Each strProperty In Me.mhshProperties.Keys.Cast(Of String).Union(OtherOrderLine.mhshProperties.Keys.Cast(Of String))
            strValue = Me.mhshProperties.Item(strProperty)
            If OtherOrderLine(strProperty) <> strValue Then
                ' Seat and item counts are matched case-insensitively, while OrderIndex must match
                ' in exact case; for example, lines differing only in TransT_intNoOfSeats (2
                ' against 3) still count as equal.
                If strProperty.ToUpper = "TRANST_INTNOOFSEATS" Or strProperty.ToUpper = "TRANSI_DECNOOFITEMS" Then
                    'Quantities are allowed to differ
                ElseIf strProperty = "OrderIndex" Then
                    'Don't care
                Else
                    Return False
                End If
            End If
        Next

        Return True
    End Function

    Public Sub IncrementQuantity(ByVal QuantityToIncrement As Double)
        ' Ticket lines add to the seat count and Item lines to the item count, while Component
        ' lines are left unchanged. A missing count converts to 0, so an absent seat count plus 2
        ' gives 2, and a stored "2" plus 3 gives 5.
        If LineType = LineType.Ticket Then
            mhshProperties.Item("TransT_intNoOfSeats") = CInt(mhshProperties.Item("TransT_intNoOfSeats")) + QuantityToIncrement
        ElseIf LineType = LineType.Item Then
            mhshProperties.Item("TransI_decNoOfItems") = CType(mhshProperties.Item("TransI_decNoOfItems"), Decimal) + QuantityToIncrement
        End If
    End Sub
End Class
