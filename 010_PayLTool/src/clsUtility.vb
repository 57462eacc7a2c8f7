' Holds constants for debit account types, card entry methods and card brand labels, plus instance
' helpers that classify a card number by its leading digits, compute a base64 HMAC-SHA256, and
' apply a form's localized resources. LocalizeForm sets the thread UI culture first, then walks
' the control tree through ApplyControlResources and ApplyControlResourcesMenu, so each control
' and menu item is loaded from the form's resources for that culture.
Option Explicit On

Imports System.Globalization
Imports System.Threading
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' This class contains miscellaneous functions
''' </summary>
Public Class clsUtility
#Region " Constants"
    Public Const DEBITACCOUNTTYPE_DEFAULT As String = "0"
    Public Const DEBITACCOUNTTYPE_SAVINGS As String = "1"
    Public Const DEBITACCOUNTTYPE_CHECKING As String = "2"

    Public Const CARDENTRYMETHOD_CHIP As String = "I"
    Public Const CARDENTRYMETHOD_NFC As String = "C"
    Public Const CARDENTRYMETHOD_SWIPE As String = "S"
    Public Const CARDENTRYMETHOD_MANUAL As String = "M"
    Public Const CARDENTRYMETHOD_VOICE As String = "N"
    Public Const CARDENTRYMETHOD_OTHER As String = "O"

    Public Const BANK As String = "DEBIT"
    Public Const CREDIT As String = "CREDIT"
    Public Const EBT As String = "EBT"
    Public Const EBTCASH As String = "EBTCASH"
    Public Const EBTFOODSTAMP As String = "EBTFOODSTAMP"
    Public Const UNKNOWN As String = "UNKNOWN"
    Public Const CASH As String = "CASH"
    Public Const VISA As String = "VISA"
    Public Const MC As String = "M/C"
    Public Const AMEX As String = "AMEX"
    Public Const DISCOVER As String = "DISCOVER"
    Public Const CBLANCHE As String = "BLANCHE"
    Public Const DINECLUB As String = "DINERS"
    Public Const JCB As String = "JCB"
    Public Const LASER As String = "LASER"
    Public Const CHINA_UNION As String = "UNIONPAY"
    Public Const SEARS As String = "SEARS"
    Public Const ACCORDD As String = "ACCORDD"
    Public Const ENROUTE As String = "ENROUTE"
    Public Const REVOLUTION As String = "REVOLUTION"
    Public Const MAESTRO As String = "MAESTRO"
    Public Const GIFTCARD As String = "GIFT"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Tests prefixes in a fixed order and returns the first match, so the order settles overlaps:
    ''' "6011..." returns DISCOVER while "6012..." falls through to the later "60" test and returns
    ''' DINECLUB, and "3530..." returns JCB while "3500..." returns AMEX. Nothing, empty or blank
    ''' input returns UNKNOWN, as does any number no test matches.
    ''' </summary>
    Public Function ParseCardTypeByNum(ByVal cardNumber As String) As String
        Try
            If String.IsNullOrWhiteSpace(cardNumber) Then Return UNKNOWN
            If cardNumber.StartsWith("4") Then Return VISA
            If cardNumber.StartsWith("6011") Then Return DISCOVER
            If cardNumber.StartsWith("38") OrElse
                cardNumber.StartsWith("304") OrElse
                cardNumber.StartsWith("305") Then Return DINECLUB
            ' The IsNumeric check keeps CInt from throwing on a prefix such as "35AB", and inputs
            ' shorter than four characters skip the range test. Example: "3589..." gives 3589,
            ' inside 3528 to 3589, so it returns JCB.
            If cardNumber.Length >= 4 Then
                If IsNumeric(cardNumber.Substring(0, 4)) Then
                    If CInt(cardNumber.Substring(0, 4)) >= 3528 AndAlso
                        CInt(cardNumber.Substring(0, 4)) <= 3589 Then Return JCB
                End If
            End If
            If cardNumber.StartsWith("6304") OrElse
                cardNumber.StartsWith("6706") OrElse
                cardNumber.StartsWith("6771") OrElse
                cardNumber.StartsWith("6709") Then Return LASER
            If cardNumber.StartsWith("34") OrElse
                cardNumber.StartsWith("35") OrElse
                cardNumber.StartsWith("37") Then Return AMEX
            If cardNumber.StartsWith("36") Then Return MC
            ' Same guard for the two-digit range: "52..." gives 52, inside 51 to 55, and returns
            ' MC, while "56..." goes on to the remaining tests.
            If cardNumber.Length >= 2 Then
                If IsNumeric(cardNumber.Substring(0, 2)) Then
                    If CInt(cardNumber.Substring(0, 2)) >= 51 AndAlso
                        CInt(cardNumber.Substring(0, 2)) <= 55 Then Return MC
                End If
            End If
            If cardNumber.StartsWith("94") OrElse
                cardNumber.StartsWith("95") OrElse
                cardNumber.StartsWith("389") Then Return CBLANCHE
            If cardNumber.StartsWith("60") Then Return DINECLUB
            If cardNumber.StartsWith("62") OrElse cardNumber.StartsWith("68") Then Return CHINA_UNION
            If cardNumber.StartsWith("530785") Then Return SEARS
            Return UNKNOWN
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Encodes Value as UTF-8 and returns the 32-byte HMAC-SHA256 as a 44-character base64 string,
    ''' so the same key and text always give the same result; a Nothing Value throws from GetBytes.
    ''' </summary>
    Public Function GetHashAsBase64(ByVal Key As Byte(), ByVal Value As String) As String
        ' Get the bytes of the string
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(Value)

        Using hmac As HMACSHA256 = New HMACSHA256(Key)

            Return Convert.ToBase64String(hmac.ComputeHash(bytes))
        End Using
    End Function

    ''' <summary>
    ''' The culture is set before resources are applied because the two-argument ApplyResources
    ''' reads CurrentUICulture; the change stays on the calling thread afterwards. Errors are
    ''' swallowed, so a failed lookup leaves the form partly or wholly unlocalized without notice.
    ''' </summary>
    Public Sub LocalizeForm(ByVal frmLcl As Form, ByVal objCulture As CultureInfo)
        Try
            System.Threading.Thread.CurrentThread.CurrentUICulture = objCulture
            Dim resources As New ComponentResourceManager(frmLcl.GetType)
            ApplyControlResources(resources, frmLcl)
        Catch ex As Exception
            ' do not throw errors here
        End Try
    End Sub

    Private Sub ApplyControlResources(ByVal resMan As ComponentResourceManager, ByVal objCtl As Control)
        ' The form itself is stored under the "$this" resource key, the designer's name for the
        ' root component, while each child is keyed by its Name.
        If TypeOf objCtl Is Form Then
            resMan.ApplyResources(objCtl, "$this")
        Else
            resMan.ApplyResources(objCtl, objCtl.Name)
        End If
        ' Recursion follows only containers, panels and group boxes, so controls whose parent is
        ' some other kind of control are not visited; a MenuStrip's items are not in Controls, so
        ' they are walked separately.
        If TypeOf objCtl Is IContainerControl Or TypeOf objCtl Is Panel Or TypeOf objCtl Is GroupBox Then
            For Each ctlChild As Control In objCtl.Controls
                ApplyControlResources(resMan, ctlChild)
            Next
        ElseIf TypeOf objCtl Is MenuStrip Then
            Dim ms As MenuStrip = objCtl
            For Each tsi As ToolStripItem In ms.Items
                If TypeOf tsi Is ToolStripMenuItem Then
                    ApplyControlResourcesMenu(resMan, tsi)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Recurses through DropDownItems so nested submenu items get their resources too; items that
    ''' are not ToolStripMenuItem, such as separators, are skipped.
    ''' </summary>
    Private Sub ApplyControlResourcesMenu(ByVal resMan As ComponentResourceManager, ByVal objCtl As ToolStripMenuItem)
        resMan.ApplyResources(objCtl, objCtl.Name)
        If TypeOf objCtl Is ToolStripMenuItem Then
            Dim menu As ToolStripMenuItem = objCtl
            For Each itm As ToolStripItem In menu.DropDownItems
                If TypeOf itm Is ToolStripMenuItem Then
                    ApplyControlResourcesMenu(resMan, itm)
                End If
            Next
        End If
    End Sub
#End Region
End Class
