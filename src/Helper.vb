Imports System.Drawing.Text

''' <summary>
''' Screen sizes, paddings, fonts and images that every screen uses.
''' </summary>
Friend Module Helper

    Friend ReadOnly DpiX As Single = ScreenDpi(True)
    Friend ReadOnly DpiY As Single = ScreenDpi(False)
    Friend ReadOnly MulX As Single = DpiX / 96.0F
    Friend ReadOnly MulY As Single = DpiY / 96.0F
    ''' <summary>
    ''' Space between a window's edge and its controls.
    ''' </summary>
    Friend ReadOnly OPadX As Integer = CInt(12 * MulX)
    Friend ReadOnly OPadY As Integer = CInt(12 * MulY)
    ''' <summary>
    ''' Space between two controls.
    ''' </summary>
    Friend ReadOnly IPadX As Integer = CInt(6 * MulX)
    Friend ReadOnly IPadY As Integer = CInt(6 * MulY)

    Friend ReadOnly DefaultFont As Font = SystemFonts.MessageBoxFont
    Friend ReadOnly BoldFont As New Font(DefaultFont, FontStyle.Bold)
    Friend ReadOnly ItalicFont As New Font(DefaultFont, FontStyle.Italic)
    Friend ReadOnly FixedFont As New Font(FontFamily.GenericMonospace, 12.0F, FontStyle.Bold)
    Friend ReadOnly SmallFixedFont As New Font(FontFamily.GenericMonospace, 8.25F)
    Friend ReadOnly HelveticaBlack As FontFamily = If(FindFamily("Helvetica Black", "Helvetica", "Arial Black", "Arial"), FontFamily.GenericSansSerif)
    Friend ReadOnly DefaultIcon As Icon = New Icon(GetType(Helper).Assembly.GetManifestResourceStream(NS & ".App.ico"))

    Private Function ScreenDpi(ByVal Horizontal As Boolean) As Single
        Try
            Using g As Graphics = Graphics.FromHwnd(IntPtr.Zero)
                Return If(Horizontal, g.DpiX, g.DpiY)
            End Using
        Catch
            Return 96.0F
        End Try
    End Function

    ''' <summary>
    ''' The first of Names that is installed; Nothing when none is.
    ''' </summary>
    Friend Function FindFamily(ByVal ParamArray Names As String()) As FontFamily
        Using Fonts As New InstalledFontCollection
            For Each Name As String In Names
                For Each Family As FontFamily In Fonts.Families
                    If Family.Name.Equals(Name, StringComparison.OrdinalIgnoreCase) Then Return Family
                Next
            Next
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' An image embedded as NS + "." + Name.
    ''' </summary>
    Friend Function GetImage(ByVal Name As String) As Image
        Using s As IO.Stream = GetType(Helper).Assembly.GetManifestResourceStream(NS & "." & Name)
            If s Is Nothing Then Throw New DeveloperOutOfCoffeeException("Dafuq?! Can't locate my own contents 0.o")
            Using tmp As New Bitmap(s)
                Return New Bitmap(tmp)
            End Using
        End Using
    End Function

    Friend Sub ShowExclaimation(ByVal Text As String)
        MsgBox(Text, MsgBoxStyle.Exclamation)
    End Sub

    ''' <summary>
    ''' Sizes the form's client area to hold every control plus the outer padding.
    ''' </summary>
    Friend Sub SetFormSize(ByVal Form As Form)
        Dim Right, Bottom As Integer
        For Each C As Control In Form.Controls
            Right = Math.Max(Right, C.Right)
            Bottom = Math.Max(Bottom, C.Bottom)
        Next
        Form.ClientSize = New Size(Right + OPadX, Bottom + OPadY)
    End Sub

End Module
