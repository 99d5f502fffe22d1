' Stands in for MetroFramework (third-party themed Windows Forms controls, not served here):
' plain Windows Forms controls with the Metro properties the designer files set.
Imports System.Drawing
Imports System.Windows.Forms

Namespace MetroFramework

    Public Enum MetroThemeStyle
        [Default] = 0
        Light = 1
        Dark = 2
    End Enum

    Public Enum MetroColorStyle
        [Default] = 0
        Black = 1
        White = 2
        Silver = 3
        Blue = 4
    End Enum

    Public Enum MetroLabelSize
        Small = 0
        Medium = 1
        Tall = 2
    End Enum

    Public Enum MetroTextBoxSize
        Small = 0
        Medium = 1
        Tall = 2
    End Enum

    ''' <summary>
    ''' Records the screen resolution a form is shown at.
    ''' </summary>
    Public Class DpiHelper
        ''' <summary>Horizontal dots per inch found by the last GetDpi, 0 before it.</summary>
        Public Shared Property DpiX As Single
        ''' <summary>Vertical dots per inch found by the last GetDpi, 0 before it.</summary>
        Public Shared Property DpiY As Single

        Public Shared Sub GetDpi(ByVal f As Form)
            Using g As Graphics = f.CreateGraphics()
                DpiX = g.DpiX
                DpiY = g.DpiY
            End Using
        End Sub
    End Class

End Namespace

Namespace MetroFramework.Controls

    Public Class MetroButton
        Inherits Button

        Public Property Highlight As Boolean
        Public Property UseSelectable As Boolean = True
        Public Property Style As MetroColorStyle
        Public Property Theme As MetroThemeStyle
    End Class

    Public Class MetroLabel
        Inherits Label

        Public Property FontSize As MetroLabelSize
        Public Property UseCustomForeColor As Boolean
    End Class

    ''' <summary>
    ''' A text box with a watermark and an optional button inside it.
    ''' </summary>
    Public Class MetroTextBox
        Inherits TextBox

        Private ReadOnly m_button As New MetroButton With {.Visible = False}

        Public ReadOnly Property CustomButton As MetroButton
            Get
                Return m_button
            End Get
        End Property
        Public Property FontSize As MetroTextBoxSize
        Public Property UseSelectable As Boolean = True
        Public Property WaterMarkColor As Color
        Public Property WaterMarkFont As Font
    End Class

End Namespace
