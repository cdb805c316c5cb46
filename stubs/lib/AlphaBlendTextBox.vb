' Stand-in for ZBobb.AlphaBlendTextBox: a TextBox whose background can be see-through.
Namespace ZBobb

    Public Class AlphaBlendTextBox
        Inherits TextBox

        ' Kept as 255 - alpha, so that it is right (opaque) while TextBox's constructor sets BackColor.
        Private transparency As Integer

        Public Sub New()
            SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        End Sub

        ''' <summary>How opaque the background is over what lies behind it: 0 none, 255 full.</summary>
        Public Property BackAlpha As Integer
            Get
                Return 255 - transparency
            End Get
            Set(ByVal value As Integer)
                transparency = 255 - value
                BackColor = MyBase.BackColor
            End Set
        End Property

        Public Overrides Property BackColor As Color
            Get
                Return MyBase.BackColor
            End Get
            Set(ByVal value As Color)
                MyBase.BackColor = Color.FromArgb(255 - transparency, value)
            End Set
        End Property

        ''' <summary>Makes the box act as when it loses the focus.</summary>
        Public Shadows Sub lostfocus()
            OnLostFocus(EventArgs.Empty)
        End Sub
    End Class

End Namespace
