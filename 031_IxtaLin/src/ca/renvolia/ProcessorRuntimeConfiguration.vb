' Holds one station's payment-processing switches and two related strings, and converts them to
' and from a single-element XML string through the Xml property. GetXml writes an attribute only
' for a flag that is True, and writes each string value only beside its flag. LoadXml parses the
' string and sets only the properties whose attributes are present, so missing attributes leave
' current values untouched. Any parse or conversion error is swallowed, which can leave the object
' partly updated if an earlier attribute was already applied.
Imports System.Xml

Namespace ca.renvolia
  ''' <summary>
  ''' This class is to be used to represent runtime configurations specific to each workstation/lane.
  ''' </summary>
  Public Class ProcessorRuntimeConfiguration

    ''' <summary>
    ''' Name of the element GetXml creates; LoadXml does not check it and reads whichever single
    ''' node the document holds.
    ''' </summary>
    Public Const __XMLROOTNODENAME As String = "ProcessorRuntimeConfiguration"

    Private _enableQuanedorProcessorOptions As Boolean = False
    Property EnableQuanedorProcessorOptions() As Boolean
      Get
        Return _enableQuanedorProcessorOptions
      End Get
      Set(ByVal value As Boolean)
        _enableQuanedorProcessorOptions = value
      End Set
    End Property

    Private _enableGiftCardOptions As Boolean = False
    Property EnableGiftCardOptions() As Boolean
      Get
        Return _enableGiftCardOptions
      End Get
      Set(ByVal value As Boolean)
        _enableGiftCardOptions = value
      End Set
    End Property

    Private _isStandaloneInstall As Boolean = False
    Property IsStandaloneInstall() As Boolean
      Get
        Return _isStandaloneInstall
      End Get
      Set(ByVal value As Boolean)
        _isStandaloneInstall = value
      End Set
    End Property

    Private _manualCardEntryMode As Boolean = False
    ''' <summary>
    ''' Kept only in step with the manual-entry flag: it is serialized and loaded solely when that
    ''' flag's attribute is written or present.
    ''' </summary>
    Private _manualCardEntryModeForRegisterId As String = String.Empty
    Property ManualCardEntryModeForRegisterId() As String
      Get
        Return _manualCardEntryModeForRegisterId
      End Get
      Set(ByVal value As String)
        _manualCardEntryModeForRegisterId = value
      End Set
    End Property

    ''' <summary>
    ''' Paired with the offline flag in the same way as the register id above is paired with manual
    ''' entry.
    ''' </summary>
    Private _offlineAuthorizationNumber As String = String.Empty
    Property OfflineAuthorizationNumber() As String
      Get
        Return _offlineAuthorizationNumber
      End Get
      Set(ByVal value As String)
        _offlineAuthorizationNumber = value
      End Set
    End Property

    Private _useOffline As Boolean = False
    Property UseOfflineMode() As Boolean
      Get
        Return _useOffline
      End Get
      Set(ByVal value As Boolean)
        _useOffline = value
      End Set
    End Property

    ''' <summary>
    ''' Backed by _manualCardEntryMode, which is declared beside the register id field.
    ''' </summary>
    Property UseManualCardEntryMode() As Boolean
      Get
        Return _manualCardEntryMode
      End Get
      Set(ByVal value As Boolean)
        _manualCardEntryMode = value
      End Set
    End Property

    ''' <summary>
    ''' Reading builds a fresh string each time; assigning merges the parsed values into this object
    ''' rather than resetting it first.
    ''' </summary>
    Property Xml() As String
      Get
        Return GetXml()
      End Get
      Set(ByVal value As String)
        LoadXml(value)
      End Set
    End Property


#Region " IsXmlSerializable Implementation "
    ''' <summary>
    ''' Flags that are False produce no attribute. With only gift cards enabled, for example, the
    ''' result is the root element carrying just EnableGiftCardOptions="True".
    ''' </summary>
    Private Function GetXml()

      Dim _xml As New XmlDocument
      _xml.AppendChild(_xml.CreateElement(__XMLROOTNODENAME))


      If _enableQuanedorProcessorOptions Then
        _xml.Item(__XMLROOTNODENAME).Attributes.Append(_xml.CreateAttribute("EnableQuanedorProcessorOptions"))
        _xml.Item(__XMLROOTNODENAME).Attributes("EnableQuanedorProcessorOptions").Value = EnableQuanedorProcessorOptions.ToString
      End If

      If _enableGiftCardOptions Then
        _xml.Item(__XMLROOTNODENAME).Attributes.Append(_xml.CreateAttribute("EnableGiftCardOptions"))
        _xml.Item(__XMLROOTNODENAME).Attributes("EnableGiftCardOptions").Value = EnableGiftCardOptions.ToString
      End If

      If _isStandaloneInstall Then
        _xml.Item(__XMLROOTNODENAME).Attributes.Append(_xml.CreateAttribute("IsStandaloneInstall"))
        _xml.Item(__XMLROOTNODENAME).Attributes("IsStandaloneInstall").Value = IsStandaloneInstall.ToString
      End If

      ' Because the register id is written only inside this block, a register id set while manual
      ' entry is off is dropped on a round trip.
      If _manualCardEntryMode Then
        _xml.Item(__XMLROOTNODENAME).Attributes.Append(_xml.CreateAttribute("UseManualCardEntryMode"))
        _xml.Item(__XMLROOTNODENAME).Attributes("UseManualCardEntryMode").Value = UseManualCardEntryMode.ToString

        _xml.Item(__XMLROOTNODENAME).Attributes.Append(_xml.CreateAttribute("ManualCardEntryModeForRegisterId"))
        _xml.Item(__XMLROOTNODENAME).Attributes("ManualCardEntryModeForRegisterId").Value = ManualCardEntryModeForRegisterId.ToString
      End If

      ' The authorization number is likewise written only while offline mode is on.
      If _useOffline Then
        _xml.Item(__XMLROOTNODENAME).Attributes.Append(_xml.CreateAttribute("UseOfflineMode"))
        _xml.Item(__XMLROOTNODENAME).Attributes("UseOfflineMode").Value = UseOfflineMode.ToString

        _xml.Item(__XMLROOTNODENAME).Attributes.Append(_xml.CreateAttribute("OfflineAuthorizationNumber"))
        _xml.Item(__XMLROOTNODENAME).Attributes("OfflineAuthorizationNumber").Value = OfflineAuthorizationNumber.ToString
      End If

      Return _xml.InnerXml
    End Function

    Private Sub LoadXml(ByVal xmlData As String)
      Try
        Dim _xml As New XmlDocument
        ' Malformed text throws here and ends the load with no property changed.
        _xml.InnerXml = xmlData

        ' An XML declaration or comment before the root adds a child node, so such input skips
        ' every assignment.
        If _xml.ChildNodes.Count = 1 Then
          Dim _document As XmlNode = _xml.ChildNodes(0)

          ' Convert.ToBoolean accepts "True" or "False" in any case, matching Boolean.ToString
          ' output; other text throws and stops the remaining assignments.
          If _document.Attributes("EnableQuanedorProcessorOptions") IsNot Nothing Then
            EnableQuanedorProcessorOptions = Convert.ToBoolean(_document.Attributes("EnableQuanedorProcessorOptions").Value)

          End If

          If _document.Attributes("EnableGiftCardOptions") IsNot Nothing Then
            EnableGiftCardOptions = Convert.ToBoolean(_document.Attributes("EnableGiftCardOptions").Value)
          End If

          If _document.Attributes("IsStandaloneInstall") IsNot Nothing Then
            IsStandaloneInstall = Convert.ToBoolean(_document.Attributes("IsStandaloneInstall").Value)
          End If

          If Not _document.Attributes("UseManualCardEntryMode") Is Nothing Then
            UseManualCardEntryMode = Convert.ToBoolean(_document.Attributes("UseManualCardEntryMode").Value)
            ' Read only when the manual-entry attribute exists, mirroring GetXml, so a lone
            ' register id attribute is ignored.
            If (Not _document.Attributes("ManualCardEntryModeForRegisterId") Is Nothing) Then
              ManualCardEntryModeForRegisterId = _document.Attributes("ManualCardEntryModeForRegisterId").Value

            End If
          End If

          If Not _document.Attributes("UseOfflineMode") Is Nothing Then
            UseOfflineMode = Convert.ToBoolean(_document.Attributes("UseOfflineMode").Value)
            ' Likewise ignored unless the UseOfflineMode attribute is present.
            If (Not _document.Attributes("OfflineAuthorizationNumber") Is Nothing) Then
              OfflineAuthorizationNumber = _document.Attributes("OfflineAuthorizationNumber").Value

            End If
          End If

        End If
      Catch ex As Exception
        ' just leave silently.  this can be called when upgrading and the class changed its properties from one version
      End Try
    End Sub
#End Region

  End Class
End Namespace
