' Stand-in for the Infragistics WinForms appearance types and button: written for VATGenerator's calls only.
Imports System.Drawing

Namespace Infragistics.Win

    Public Enum DefaultableBoolean
        [Default]
        [True]
        [False]
    End Enum

    Public Enum UIElementBorderStyle
        [Default]
        Solid
        Dotted
    End Enum

    Public Enum GradientStyle
        [Default]
        Vertical
        Horizontal
    End Enum

    Public Enum GradientAlignment
        [Default]
        Element
    End Enum

    Public Enum TextTrimming
        [Default]
        EllipsisCharacter
    End Enum

    Public Enum HeaderStyle
        [Default]
        WindowsXPCommand
    End Enum

    Public Enum HAlign
        [Default]
        Left
        Center
        Right
    End Enum

    Public Class FontData
        Public Property Bold As DefaultableBoolean
    End Class

    ''' <summary>
    ''' Every value is only stored and nothing here paints with it, unlike Infragistics, where
    ''' appearances set the colors, gradients and fonts drawn.
    ''' </summary>
    Public Class Appearance
        Public Property BackColor As Color
        Public Property BackColor2 As Color
        Public Property BorderColor As Color
        Public Property ForeColor As Color
        Public Property BackGradientStyle As GradientStyle
        Public Property BackGradientAlignment As GradientAlignment
        Public Property TextTrimming As TextTrimming
        Public Property TextHAlign As HAlign
        Public ReadOnly Property FontData As New FontData

        Public Property TextHAlignAsString As String
            Get
                Return TextHAlign.ToString()
            End Get
            Set(value As String)
                TextHAlign = CType([Enum].Parse(GetType(HAlign), value, True), HAlign)
            End Set
        End Property
    End Class

End Namespace

Namespace Infragistics.Win.Misc

    Public Class UltraButton
        Inherits System.Windows.Forms.Button
    End Class

End Namespace
