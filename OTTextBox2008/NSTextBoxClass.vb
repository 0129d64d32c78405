Option Strict Off
Option Explicit On

Imports System.IO

''' <summary>
''' A text label on a chart: a click places it (user coordinates: X = bar, Y = price), the keys typed then make its text
''' (Enter or Escape ends the typing, Backspace takes back a character), it is dragged to move it and drawn with the
''' chart's picture (IOTPicture.Text).
''' </summary>
Public Class NSTextBoxClass
    Inherits CGraphBase

    ''' <summary>
    ''' Written first by GetSettings. SetSettings stops without changing anything when the first
    ''' Int32 it reads differs from this number, so any change to the settings layout needs a new
    ''' number here.
    ''' </summary>
    Private Const SETTINGS_VERSION As Integer = 1
    ''' <summary>How close (in pixels) a click must be to the label's anchor to hit it.</summary>
    Private Const HIT_PIXELS As Single = 8

    ''' <summary>
    ''' Initialize sets these three references and Terminate clears them. Draw and Hit check
    ''' moPicture for Nothing, so both keep working after Terminate.
    ''' </summary>
    Private moPicture As IOTPicture
    Private moGraphManager As IOTGraphManager
    Private moDP As IOTDP
    ''' <summary>
    ''' The chart zone. GraphScale and property enuGraphPropChartZone read and write it, and it is
    ''' the last value in the saved settings.
    ''' </summary>
    Private mnScale As Integer
    Private mbSelected As Boolean
    ''' <summary>
    ''' The anchor in user coordinates. The first click sets it, a drag moves it, and Draw passes it
    ''' to Text as the label's position.
    ''' </summary>
    Private mfX As Single
    Private mfY As Single
    ''' <summary>
    ''' Starts empty rather than Nothing, so the Length checks in KeyDown and IsEmpty work before
    ''' any key has been typed.
    ''' </summary>
    Private msText As String = ""
    Private mnColor As Integer
    ''' <summary>0 not placed, 1 being typed, 2 complete.</summary>
    Private mnState As Integer
    ''' <summary>
    ''' Set only by a MouseDown that hits the anchor and cleared by every MouseUp. MouseMove moves
    ''' the label only while it is set.
    ''' </summary>
    Private mbDragging As Boolean

    Public Overrides Sub Initialize(ByVal oPicture As IOTPicture, ByVal oGraphManager As IOTGraphManager, ByVal oDP As COTDPBase)
        moPicture = oPicture
        moGraphManager = oGraphManager
        moDP = oDP
    End Sub

    Public Overrides Sub Terminate()
        moPicture = Nothing
        moGraphManager = Nothing
        moDP = Nothing
    End Sub

    ''' <summary>
    ''' The origin, size and record-range arguments are ignored: the label is drawn at its stored
    ''' user coordinates, and nothing is drawn before the first click places it.
    ''' </summary>
    Public Overrides Sub Draw(ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        If moPicture Is Nothing OrElse mnState = 0 Then Exit Sub
        ' While typing, a "|" caret is appended, so text "Hi" shows as "Hi|". Once the label is
        ' complete, the bare text is shown.
        moPicture.Text(IIf(mnState = 1, msText & "|", msText), mfX, mfY, 0, 0, mnColor, Nothing, 0)
    End Sub

    ''' <summary>
    ''' Turns the pixel tolerance into user units with the picture's one-pixel size, taken as an
    ''' absolute value. For example, with OnePixelSizeX = 0.05 a click within 0.4 bar of mfX hits.
    ''' Without a picture, one pixel counts as one user unit, so the tolerance is 8 units each way.
    ''' </summary>
    Private Function Hit(ByVal fX As Single, ByVal fY As Single) As Boolean
        Dim fPX As Single = 1, fPY As Single = 1
        If Not moPicture Is Nothing Then
            fPX = Math.Abs(moPicture.OnePixelSizeX)
            fPY = Math.Abs(moPicture.OnePixelSizeY)
        End If
        Return Math.Abs(fX - mfX) <= HIT_PIXELS * fPX AndAlso Math.Abs(fY - mfY) <= HIT_PIXELS * fPY
    End Function

    ''' <summary>
    ''' The first click on an unplaced label places it and starts typing, and returns True to claim
    ''' the click. Every later click claims only when it starts a drag, which needs a hit on the
    ''' anchor.
    ''' </summary>
    Public Overrides Function MouseDown(ByVal nButton As enuMouseButtons, ByVal Shift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        If mnState = 0 Then
            mfX = fX
            mfY = fY
            mnState = 1
            Return True
        End If
        ' A click away from the label while it is being typed does not end the typing. It only
        ' fails to start a drag.
        mbDragging = Hit(fX, fY)
        Return mbDragging
    End Function

    ''' <summary>
    ''' The anchor jumps to the pointer itself, with no grab offset kept, so a drag puts the anchor
    ''' under the cursor.
    ''' </summary>
    Public Overrides Function MouseMove(ByVal nButton As enuMouseButtons, ByVal Shift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        If Not mbDragging Then Return False
        mfX = fX
        mfY = fY
        Return True
    End Function

    Public Overrides Function MouseUp(ByVal Button As enuMouseButtons, ByVal Shift As enuKeyMasks, ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        Dim bWasDragging As Boolean = mbDragging
        mbDragging = False
        ' Also claims the mouse-up that follows the placing click, because the state is then 1.
        Return bWasDragging OrElse mnState = 1
    End Function

    ''' <summary>While the label is typed: characters are added, Backspace takes one back, Enter or Escape ends it.</summary>
    Public Overrides Function KeyDown(ByVal nKeyCode As Short, ByVal nShift As enuKeyMasks) As Boolean
        ' Keys are taken only while the label is being typed. In states 0 and 2 they go unhandled
        ' and pass to other handlers.
        If mnState <> 1 Then Return False
        Select Case nKeyCode
            Case System.Windows.Forms.Keys.Enter, System.Windows.Forms.Keys.Escape
                ' Enter and Escape both keep the text typed so far; Escape does not discard it.
                mnState = 2
            Case System.Windows.Forms.Keys.Back
                ' Backspace on empty text changes nothing but is still reported as handled.
                If msText.Length > 0 Then msText = msText.Substring(0, msText.Length - 1)
            Case Else
                ' Keys that KeyText cannot map return False with the text unchanged, so the host
                ' may handle them.
                Dim sChar As String = KeyText(nKeyCode, (nShift And enuKeyMasks.enuShiftMask) <> 0)
                If sChar.Length = 0 Then Return False
                msText &= sChar
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Letter key codes A to Z equal the uppercase character codes, so ChrW gives the capital
    ''' letter, which is lowercased without Shift: Keys.A (65) gives "a", or "A" with Shift. Digit
    ''' keys give their digit even with Shift. Space gives " ", and any other key gives "".
    ''' </summary>
    Private Shared Function KeyText(ByVal nKeyCode As Short, ByVal bShift As Boolean) As String
        Select Case nKeyCode
            Case System.Windows.Forms.Keys.A To System.Windows.Forms.Keys.Z
                Return IIf(bShift, ChrW(nKeyCode), Char.ToLowerInvariant(ChrW(nKeyCode)))
            Case System.Windows.Forms.Keys.D0 To System.Windows.Forms.Keys.D9
                Return ChrW(nKeyCode)
            Case System.Windows.Forms.Keys.Space
                Return " "
            Case Else
                Return ""
        End Select
    End Function

    Public Overrides Function Delete(ByVal fX As Single, ByVal fY As Single, ByVal fOri_X As Single, ByVal fOri_Y As Single, ByVal fWidth As Single, ByVal fHeight As Single) As Boolean
        ' Only reports whether the point hits the anchor; removing the label is left to the
        ' caller.
        Return Hit(fX, fY)
    End Function

    Public Overrides Function GetProperties(ByVal nPropID As Short) As Object
        ' Only the chart zone and the graph type are answered; every other ID gives Nothing.
        Select Case nPropID
            Case enuGraphProp.enuGraphPropChartZone : Return mnScale
            Case enuGraphProp.enuGraphType : Return enuGraphType.enuTextBox
            Case Else : Return Nothing
        End Select
    End Function

    Public Overrides Sub SetProperties(ByVal nPropID As Short, ByVal Value As Object)
        If nPropID = enuGraphProp.enuGraphPropChartZone Then mnScale = CInt(Value)
    End Sub

    Public Overrides ReadOnly Property Type() As enuGraphType
        Get
            Return enuGraphType.enuTextBox
        End Get
    End Property

    Public Overrides Property GraphScale() As Integer
        Get
            Return mnScale
        End Get
        Set(ByVal Value As Integer)
            mnScale = Value
        End Set
    End Property

    Public Overrides Property Selected() As Boolean
        Get
            Return mbSelected
        End Get
        Set(ByVal Value As Boolean)
            mbSelected = Value
        End Set
    End Property

    ''' <summary>Version, place, text and colour (what SetSettings reads back).</summary>
    Public Overrides Function GetSettings() As Byte()
        ' Writes an Int32 version, two Singles, a length-prefixed string and two Int32s.
        ' SetSettings must read them in exactly this order. Flush runs before ToArray so every
        ' written byte is in the returned array.
        Using oStream As New MemoryStream, oWriter As New BinaryWriter(oStream)
            oWriter.Write(SETTINGS_VERSION)
            oWriter.Write(mfX)
            oWriter.Write(mfY)
            oWriter.Write(msText)
            oWriter.Write(mnColor)
            oWriter.Write(mnScale)
            oWriter.Flush()
            Return oStream.ToArray()
        End Using
    End Function

    Public Overrides Sub SetSettings(ByVal oSettings() As Byte)
        ' Nothing or an empty array leaves the label exactly as it was.
        If oSettings Is Nothing OrElse oSettings.Length = 0 Then Exit Sub
        ' An array shorter than the layout makes a Read throw EndOfStreamException after the
        ' fields read so far have been assigned.
        Using oReader As New BinaryReader(New MemoryStream(oSettings))
            If oReader.ReadInt32() <> SETTINGS_VERSION Then Exit Sub
            mfX = oReader.ReadSingle()
            mfY = oReader.ReadSingle()
            msText = oReader.ReadString()
            mnColor = oReader.ReadInt32()
            mnScale = oReader.ReadInt32()
        End Using
        ' A loaded label counts as complete: it shows no caret and does not capture keys.
        mnState = 2
    End Sub

    Public Overrides ReadOnly Property IsEmpty() As Boolean
        Get
            ' Empty when never placed, or when finished with no text, as after Enter straight
            ' after the placing click. A label still being typed is not empty, even with no text.
            Return mnState = 0 OrElse (mnState = 2 AndAlso msText.Length = 0)
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return "Text"
        End Get
    End Property

    Public Overrides Property DataObject() As IOTDP
        Get
            Return moDP
        End Get
        Set(ByVal Value As IOTDP)
            moDP = Value
        End Set
    End Property

    Public Overrides ReadOnly Property PictureObject() As IOTPicture
        Get
            Return moPicture
        End Get
    End Property

End Class
