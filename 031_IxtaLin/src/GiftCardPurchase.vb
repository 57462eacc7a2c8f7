' Collects the gift cards sold in one purchase together with the register and cashier, and
' serialises the register and cards to XML. Each card goes through AddGiftCard, which refuses a
' second card with the same card number. Loading from XML uses the same method, so duplicates in
' stored data are rejected too. The XML nests each card's own Xml output under a GiftCards
' element; Cashier is neither written nor read.
Imports System.Collections.Generic
Imports System.Linq

Public Class GiftCardPurchase
  ''' <summary>
  ''' Same root name as GiftCard, so parsing a purchase string as a single card finds none of the
  ''' card elements and changes nothing.
  ''' </summary>
  Public Const __XMLROOTNODENAME As String = "GiftCard" 'used for serialization of the custom object to and from a string

  Public Const __ELEMENT_REGISTER As String = "Register"
  Public Const __ELEMENT_GIFTCARDS As String = "GiftCards"

#Region "Property Members"
  Private _cashier As String = String.Empty
  Private _giftCards As List(Of GiftCard) = New List(Of GiftCard)
  Private _register As String = String.Empty
#End Region

#Region "Public Properties"
  Public Property Cashier() As String
    Get
      Return Me._cashier
    End Get
    Set(ByVal value As String)
      Me._cashier = value
    End Set
  End Property

  Public Property GiftCards() As List(Of GiftCard)
    Get
      ' The live list is returned, so callers that add to it directly skip the duplicate check in
      ' AddGiftCard.
      Return _giftCards
    End Get
    Set(ByVal value As List(Of GiftCard))
      'do nothing:  to prevent an external object from setting this value
    End Set
  End Property

  Public Property Register() As String
    Get
      Return Me._register
    End Get
    Set(ByVal value As String)
      Me._register = value
    End Set
  End Property

  Public ReadOnly Property TotalValueOfAllCards() As Double
    Get
      ' Sums Amount in hundredths without dividing by 100, e.g. cards of 1250 and 500 give 1750.
      Return Me._giftCards.Sum(Function(item As GiftCard) item.Amount)
    End Get
  End Property

  'added property to consolidate the reading and writing of the XML used for the control data (persistence in database)
  Public Property Xml() As String
    Get
      Return Me.GetXmlData()
    End Get
    Set(ByVal value As String)
      Me.LoadXmlData(value)
    End Set
  End Property
#End Region

#Region "Constructor"

#End Region

#Region "Private Functions"

#End Region

#Region "Public Functions"
  ''' <summary>
  ''' The Double amount is narrowed to the Integer Amount on assignment and is taken as hundredths.
  ''' The transaction number becomes RenvoliaTransactionNumber, and POSTransactionNumber stays
  ''' empty.
  ''' </summary>
  Public Sub AddGiftCard(ByVal trasactionNumber As String, ByVal giftCardNumber As String, ByVal amount As Double)
    Dim GC As New GiftCard
    GC.Amount = amount
    GC.CardNumber = giftCardNumber
    GC.RenvoliaTransactionNumber = trasactionNumber

    Me.AddGiftCard(GC)
  End Sub

  ''' <summary>
  ''' Card numbers are compared with String.Equals, which is ordinal and case-sensitive, so "ab1"
  ''' and "AB1" count as different cards.
  ''' </summary>
  Public Sub AddGiftCard(ByVal giftCard As GiftCard)
    'check if the gift card alrady exists in the list
    If Not IsNothing(Me.GiftCards.FirstOrDefault(Function(x As GiftCard) (x.CardNumber.Equals(giftCard.CardNumber)))) Then
      Throw New Exception(String.Format("Gift Card {0} has already been added", giftCard.CardNumber))
    Else
      Me.GiftCards.Add(giftCard)
    End If
  End Sub

  Private Function GetXmlData() As String
    Dim xmlDoc As New Xml.XmlDocument
    xmlDoc.AppendChild(xmlDoc.CreateElement(GiftCardPurchase.__XMLROOTNODENAME))
    xmlDoc.Item(GiftCardPurchase.__XMLROOTNODENAME).AppendChild(xmlDoc.CreateElement(GiftCardPurchase.__ELEMENT_REGISTER))
    xmlDoc.Item(GiftCardPurchase.__XMLROOTNODENAME).Item(GiftCardPurchase.__ELEMENT_REGISTER).InnerText = Me.Register

    xmlDoc.Item(GiftCardPurchase.__XMLROOTNODENAME).AppendChild(xmlDoc.CreateElement(GiftCardPurchase.__ELEMENT_GIFTCARDS))
    For Each x As GiftCard In Me._giftCards
      ' Each card's string is appended to the element's markup and reparsed, giving e.g.
      ' <GiftCard><Register>3</Register><GiftCards><GiftCard><Amount>1250</Amount>...</GiftCard></GiftCards></GiftCard>.
      xmlDoc.Item(GiftCardPurchase.__XMLROOTNODENAME).Item(GiftCardPurchase.__ELEMENT_GIFTCARDS).InnerXml += x.Xml
    Next
    Return xmlDoc.InnerXml
  End Function

  Private Sub LoadXmlData(ByVal xmlData As String)
    If Not xmlData.IsNullOrWhiteSpace AndAlso xmlData.StartsWith("<") AndAlso xmlData.EndsWith(">") Then
      Try
        Dim xmlDoc As Xml.XmlDocument
        xmlDoc = New Xml.XmlDocument
        xmlDoc.XmlResolver = Nothing
        xmlDoc.InnerXml = xmlData
        If IsNothing(xmlDoc.Item(GiftCardPurchase.__XMLROOTNODENAME)) Then
          Exit Sub
        Else
          If Not IsNothing(xmlDoc.Item(GiftCardPurchase.__XMLROOTNODENAME).Item(GiftCardPurchase.__ELEMENT_REGISTER)) Then
            Me.Register = xmlDoc(GiftCardPurchase.__XMLROOTNODENAME)(GiftCardPurchase.__ELEMENT_REGISTER).InnerText
          End If

          If Not IsNothing(xmlDoc(GiftCardPurchase.__XMLROOTNODENAME)(GiftCardPurchase.__ELEMENT_GIFTCARDS)) Then
            ' Every child node of GiftCards is handed to a new card as its own markup. Loading
            ' appends to the cards already held rather than replacing them.
            For Each s As Xml.XmlNode In xmlDoc(GiftCardPurchase.__XMLROOTNODENAME)(GiftCardPurchase.__ELEMENT_GIFTCARDS)
              Dim GC As New GiftCard
              GC.Xml = s.OuterXml
              Me.AddGiftCard(GC)
            Next
          End If
        End If
      Catch ex As Exception
        ' A duplicate card number also ends here, and cards added before the failure stay in the
        ' list.
        Throw New Exception("Invalid XML for GiftCard")
      End Try
    End If
  End Sub
#End Region

End Class
