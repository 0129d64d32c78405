Option Strict Off
Option Explicit On

''' <summary>Turns Windows Forms pictures into the OLE picture objects that INSMouseForm takes.</summary>
Public NotInheritable Class COleConvertor

    ''' <summary>
    ''' Reported by Type, so OLE clients treat Handle as an icon handle.
    ''' </summary>
    Private Const PICTYPE_ICON As Short = 3
    ''' <summary>
    ''' HIMETRIC units are hundredths of a millimetre, 2540 to the inch; Width and Height convert
    ''' pixels to them.
    ''' </summary>
    Private Const HIMETRIC_PER_INCH As Integer = 2540

    ''' <summary>An OLE picture (icon type) of a cursor; Width and Height in HIMETRIC, as OLE pictures give them.</summary>
    Private Class CCursorPicture
        Implements stdole.IPictureDisp

        ''' <summary>
        ''' The cursor is held, not copied; Handle and Size read it on every call, so it must stay
        ''' alive while the picture is used.
        ''' </summary>
        Private ReadOnly moCursor As Cursor

        Public Sub New(ByVal oCursor As Cursor)
            moCursor = oCursor
        End Sub

        Public ReadOnly Property Cursor() As Cursor
            Get
                Return moCursor
            End Get
        End Property

        Public ReadOnly Property Handle() As Integer Implements stdole.IPictureDisp.Handle
            Get
                ' The cursor's native handle, narrowed to the Integer that IPictureDisp declares.
                Return moCursor.Handle.ToInt32()
            End Get
        End Property

        Public ReadOnly Property hPal() As Integer Implements stdole.IPictureDisp.hPal
            Get
                ' No palette is supplied.
                Return 0
            End Get
        End Property

        Public ReadOnly Property Type() As Short Implements stdole.IPictureDisp.Type
            Get
                Return PICTYPE_ICON
            End Get
        End Property

        Public ReadOnly Property Width() As Integer Implements stdole.IPictureDisp.Width
            Get
                ' Pixels to HIMETRIC at 96 pixels per inch, with integer division: a 32-pixel
                ' cursor gives 32 * 2540 \ 96 = 846.
                Return moCursor.Size.Width * HIMETRIC_PER_INCH \ 96
            End Get
        End Property

        Public ReadOnly Property Height() As Integer Implements stdole.IPictureDisp.Height
            Get
                Return moCursor.Size.Height * HIMETRIC_PER_INCH \ 96
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Private constructor; only the shared function is used.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function IPictureDispFromCursor(ByVal oCursor As Cursor) As stdole.IPictureDisp
        ' Nothing in gives Nothing out rather than an empty picture.
        If oCursor Is Nothing Then Return Nothing
        Return New CCursorPicture(oCursor)
    End Function

End Class
