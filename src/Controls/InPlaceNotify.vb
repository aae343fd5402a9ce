' Shows a label whose left padding holds an error or warning icon chosen by Style. Setting Style
' drops the cached image; the next background paint calls Regen, which loads the matching
' resource, scales it to s16 and centres clip in the padding the constructor reserves.
' OnPaintBackground then draws only the part of that icon inside the invalid area, through
' library.colormatrix_gray when the control is disabled.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace Controls
Partial Friend Class InPlaceNotify
    Inherits System.Windows.Forms.Label

    Public Enum styles As Integer
        None = 0
        [Error] = 1
        Warning = 2
    End Enum

    Private image As Image,
            clip, intersection As Rectangle,
            show_image As Boolean,
            display_style As styles

    ''' <summary>
    ''' Disposing the cached image on a change makes the next paint rebuild it for the new style;
    ''' None only hides it, and any other value than Error gets the exclamation icon.
    ''' </summary>
    Friend Property Style As styles
        Get
            Return display_style
        End Get

        Set(value As styles)

            If display_style <> value Then

                display_style = value
                If Not image Is Nothing Then image.Dispose() : image = Nothing
                show_image = (value <> styles.None) : Refresh()

            End If

        End Set
    End Property


    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        If disposing Then
            If Not image Is Nothing Then image.Dispose() : image = Nothing
            display_style = styles.None
        End If

        MyBase.Dispose(disposing)

    End Sub


    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)

        MyBase.OnPaintBackground(e)

        If show_image = True Then

            If image Is Nothing Then Regen()

            intersection = e.ClipRectangle

            If intersection.IntersectsWith(clip) = True Then

                With e.Graphics

                    ' The source offset maps the invalid area back into the image: with clip at
                    ' (2, 3) and an intersection starting at (10, 3), drawing starts at image
                    ' pixel (8, 0).
                    intersection.Intersect(clip)

                    If Me.Enabled = True Then
                        .DrawImage(image, intersection, intersection.X - clip.X, intersection.Y - clip.Y, intersection.Width, intersection.Height, GraphicsUnit.Pixel)
                    Else
                        .DrawImage(image, intersection, intersection.X - clip.X, intersection.Y - clip.Y, intersection.Width, intersection.Height, GraphicsUnit.Pixel, library.colormatrix_gray)
                    End If

                End With

            End If

            intersection = Nothing

        End If

    End Sub

    Private rxi As Rectangle

    ''' <summary>
    ''' Builds the icon of the current style at s16 and centres clip on it inside the left padding.
    ''' </summary>
    Private Sub Regen()
        Dim size As Integer = DPI_variables.s16
        Dim source As Image
        If display_style = styles.Error Then
            source = If(lib_system_related.is_dpi_scaled, My.Resources.icon_error_64, My.Resources.icon_error_16)
        Else
            source = If(lib_system_related.is_dpi_scaled, My.Resources.icon_exclamation_64, My.Resources.icon_exclamation_16)
        End If
        ' clip uses Height as it is at rebuild time; with s21 of 21, s16 of 16 and Height 22 it
        ' lands at (2, 3).
        clip = New Rectangle((DPI_variables.s21 - size) \ 2, (Height - size) \ 2, size, size)
        image = lib_DPI_variables.Resize(source, size, size)
        source.Dispose()
    End Sub


    Public Sub New()

        MyBase.New()

        SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        UpdateStyles()

        TextAlign = ContentAlignment.MiddleLeft
        Padding = New Padding(DPI_variables.s21, 0, 0, 0)

    End Sub

End Class
End Namespace
