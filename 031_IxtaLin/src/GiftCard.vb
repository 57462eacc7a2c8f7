''' <summary>
''' Holds one gift card's amount in hundredths, its card number and two transaction numbers, and
''' converts them to and from an XML string through the Xml property. Reading Xml builds a fresh
''' document with a GiftCard root and one child element per value. Writing Xml parses the string and
''' copies each element it finds onto the matching property. Because the same element-name constants
''' drive both directions, a string produced by reading Xml loads back into the same values.
''' AmountAsCurrency is derived from Amount, so only Amount is stored.
''' </summary>
Public Class GiftCard
  Public Const __XMLROOTNODENAME As String = "GiftCard" 'used for serialization of the custom object to and from a string

  ''' <summary>
  ''' These names are both written and looked up, so renaming one changes the stored format, and
  ''' strings saved earlier then load without that value.
  ''' </summary>
  Public Const __ELEMENT_AMOUNT As String = "Amount"
  Public Const __ELEMENT_CARDNUMBER As String = "CardNumber"
  Public Const __ELEMENT_RENVOLIATRANSACTIONNUMBER As String = "RenvoliaTransactionNumber"
  Public Const __ELEMENT_POSTRANSACTIONNUMBER As String = "POSTransactionNumber"

#Region "Property Members"
  ''' <summary>
  ''' Whole hundredths of the currency unit; AmountAsCurrency gives the divided value.
  ''' </summary>
  Private _amount As Integer = 0
  Private _cardNumber As String = String.Empty
  Private _renvoliaTransactionNumber As String = String.Empty
  Private _posTransactionNumber As String = String.Empty
#End Region

#Region "Public Properties"
  Public Property Amount() As Integer
    Get
      Return Me._amount
    End Get
    Set(ByVal value As Integer)
      Me._amount = value
    End Set
  End Property

  Public ReadOnly Property AmountAsCurrency() As Double
    Get
      If Me._amount = 0 Then
        Return 0
      End If
      ' VB's / operator always divides as floating point, so an Amount of 1250 gives 12.5 rather
      ' than 12.
      Return Me._amount / 100
    End Get
  End Property

  Public Property CardNumber() As String
    Get
      Return Me._cardNumber
    End Get
    Set(ByVal value As String)
      Me._cardNumber = value
    End Set
  End Property

  Public Property RenvoliaTransactionNumber() As String
    Get
      Return Me._renvoliaTransactionNumber
    End Get
    Set(ByVal value As String)
      Me._renvoliaTransactionNumber = value
    End Set
  End Property

  Public Property POSTransactionNumber() As String
    Get
      Return Me._posTransactionNumber
    End Get
    Set(ByVal value As String)
      Me._posTransactionNumber = value
    End Set
  End Property

  'added property to consolidate the reading and writing of the XML used for the control data (persistence in database)
  Public Property Xml() As String
    Get
      Return Me.GetXmlData()
    End Get
    Set(ByVal value As String)
      ' Loading only overwrites properties whose elements are present, so values already set
      ' survive when the string omits them.
      Me.LoadXmlData(value)
    End Set
  End Property
#End Region

#Region "Constructor"

#End Region

#Region "Private Functions"
  ''' <summary>
  ''' Every element is written even when its value is empty, e.g.
  ''' &lt;GiftCard&gt;&lt;Amount&gt;1250&lt;/Amount&gt;&lt;CardNumber&gt;..&lt;/CardNumber&gt;&lt;RenvoliaTransactionNumber&gt;..&lt;/RenvoliaTransactionNumber&gt;&lt;POSTransactionNumber&gt;..&lt;/POSTransactionNumber&gt;&lt;/GiftCard&gt;.
  ''' InnerText escapes markup characters in the values.
  ''' </summary>
  Private Function GetXmlData() As String
    Dim xmlDoc As New Xml.XmlDocument
    ' The root must exist before the lookups below, which each find the first child element with
    ' the given name.
    xmlDoc.AppendChild(xmlDoc.CreateElement(GiftCard.__XMLROOTNODENAME))
    xmlDoc.Item(GiftCard.__XMLROOTNODENAME).AppendChild(xmlDoc.CreateElement(GiftCard.__ELEMENT_AMOUNT))
    xmlDoc.Item(GiftCard.__XMLROOTNODENAME).Item(GiftCard.__ELEMENT_AMOUNT).InnerText = Me.Amount.ToString

    xmlDoc.Item(GiftCard.__XMLROOTNODENAME).AppendChild(xmlDoc.CreateElement(GiftCard.__ELEMENT_CARDNUMBER))
    xmlDoc.Item(GiftCard.__XMLROOTNODENAME).Item(GiftCard.__ELEMENT_CARDNUMBER).InnerText = Me.CardNumber

    xmlDoc.Item(GiftCard.__XMLROOTNODENAME).AppendChild(xmlDoc.CreateElement(GiftCard.__ELEMENT_RENVOLIATRANSACTIONNUMBER))
    xmlDoc.Item(GiftCard.__XMLROOTNODENAME).Item(GiftCard.__ELEMENT_RENVOLIATRANSACTIONNUMBER).InnerText = Me.RenvoliaTransactionNumber

    xmlDoc.Item(GiftCard.__XMLROOTNODENAME).AppendChild(xmlDoc.CreateElement(GiftCard.__ELEMENT_POSTRANSACTIONNUMBER))
    xmlDoc.Item(GiftCard.__XMLROOTNODENAME).Item(GiftCard.__ELEMENT_POSTRANSACTIONNUMBER).InnerText = Me.POSTransactionNumber

    Return xmlDoc.InnerXml
  End Function

  Private Sub LoadXmlData(ByVal xmlData As String)
    ' Strings that do not start with < and end with > are ignored and leave every property
    ' unchanged.
    If Not xmlData.IsNullOrWhiteSpace AndAlso xmlData.StartsWith("<") AndAlso xmlData.EndsWith(">") Then
      Try
        Dim xmlDoc As Xml.XmlDocument
        xmlDoc = New Xml.XmlDocument
        ' With no resolver, the parser does not fetch external DTDs or entities referenced by the
        ' input.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.InnerXml = xmlData
        ' A well-formed document with a different root name is not treated as an error: the method
        ' returns without changing anything.
        If IsNothing(xmlDoc.Item(GiftCard.__XMLROOTNODENAME)) Then
          Exit Sub
        Else
          If Not IsNothing(xmlDoc(GiftCard.__XMLROOTNODENAME)(GiftCard.__ELEMENT_AMOUNT)) Then
            ' The text is parsed as a Double using the current culture and then narrowed to
            ' Integer on assignment. That rounds a tie to the nearest even number, e.g. 1250.5
            ' becomes 1250, and overflows for values outside Integer range.
            Me.Amount = Convert.ToDouble(xmlDoc(GiftCard.__XMLROOTNODENAME)(GiftCard.__ELEMENT_AMOUNT).InnerText)
          End If
          If Not IsNothing(xmlDoc(GiftCard.__XMLROOTNODENAME)(GiftCard.__ELEMENT_CARDNUMBER)) Then
            Me.CardNumber = xmlDoc(GiftCard.__XMLROOTNODENAME)(GiftCard.__ELEMENT_CARDNUMBER).InnerText
          End If
          If Not IsNothing(xmlDoc(GiftCard.__XMLROOTNODENAME)(GiftCard.__ELEMENT_RENVOLIATRANSACTIONNUMBER)) Then
            Me.RenvoliaTransactionNumber = xmlDoc(GiftCard.__XMLROOTNODENAME)(GiftCard.__ELEMENT_RENVOLIATRANSACTIONNUMBER).InnerText
          End If
          If Not IsNothing(xmlDoc(GiftCard.__XMLROOTNODENAME)(GiftCard.__ELEMENT_POSTRANSACTIONNUMBER)) Then
            Me.POSTransactionNumber = xmlDoc(GiftCard.__XMLROOTNODENAME)(GiftCard.__ELEMENT_POSTRANSACTIONNUMBER).InnerText
          End If
        End If
      Catch ex As Exception
        ' Any parse, format or overflow failure surfaces with this one message, and the original
        ' exception is not kept as the inner exception.
        Throw New Exception("Invalid XML for GiftCard")
      End Try
    End If
  End Sub
#End Region

#Region "Public Functions"

#End Region

End Class
