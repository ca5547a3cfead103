''' <summary>
''' Shared colours of the dark theme used by Form1's pieces and its overlay controls.
''' </summary>
Public NotInheritable Class ThemeColors
    ''' <summary>
    ''' Every colour in this class is fully opaque: all but TextWhite come from the three-argument
    ''' FromArgb, which sets alpha to 255.
    ''' </summary>
    Public Shared ReadOnly BgDark As Color = Color.FromArgb(30, 30, 30)
    Public Shared ReadOnly TextWhite As Color = Color.White
    Public Shared ReadOnly TextLightCyan As Color = Color.FromArgb(180, 230, 255)
    Public Shared ReadOnly TextOrange As Color = Color.FromArgb(255, 165, 60)
    ''' <summary>
    ''' Same RGB as BorderActive, but a separate field, so changing one leaves the other as it is.
    ''' </summary>
    Public Shared ReadOnly TextCountBadge As Color = Color.FromArgb(80, 230, 250)
    Public Shared ReadOnly BorderNormal As Color = Color.FromArgb(90, 90, 90)
    Public Shared ReadOnly BorderActive As Color = Color.FromArgb(80, 230, 250)
    Public Shared ReadOnly ModeInactive As Color = Color.FromArgb(60, 60, 60)
    ''' <summary>
    ''' Same value as DragSource, kept as its own field.
    ''' </summary>
    Public Shared ReadOnly ModeActiveBlue As Color = Color.FromArgb(0, 120, 215)
    ''' <summary>
    ''' Same green as PauseGreen, again a separate field.
    ''' </summary>
    Public Shared ReadOnly ModeActiveGreen As Color = Color.FromArgb(0, 140, 70)
    Public Shared ReadOnly DragModeGreen As Color = Color.FromArgb(0, 220, 110)
    Public Shared ReadOnly DragSource As Color = Color.FromArgb(0, 120, 215)
    Public Shared ReadOnly DragTarget As Color = Color.FromArgb(0, 160, 90)
    Public Shared ReadOnly PauseGreen As Color = Color.FromArgb(0, 140, 70)
    Public Shared ReadOnly StopRed As Color = Color.FromArgb(190, 40, 40)
    Public Shared ReadOnly PlayingOrange As Color = Color.FromArgb(230, 110, 20)
    Public Shared ReadOnly ContinueGold As Color = Color.FromArgb(200, 160, 30)
    ''' <summary>
    ''' Only 5 units lighter per channel than BgDark (30, 30, 30).
    ''' </summary>
    Public Shared ReadOnly PlayedDim As Color = Color.FromArgb(35, 35, 35)
    Public Shared ReadOnly PlayedDimYellow As Color = Color.FromArgb(220, 200, 90)
    Public Shared ReadOnly DisabledGray As Color = Color.FromArgb(50, 50, 50)
    Public Shared ReadOnly DisabledText As Color = Color.FromArgb(120, 120, 120)
End Class
