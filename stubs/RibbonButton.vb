' Stand-in for the mRibbon.RibbonButton control (not served by any registry): a flat Button that
' shows its image above its text, with the two members the designer sets.
Namespace mRibbon
    Public Class RibbonButton
        Inherits System.Windows.Forms.Button

        Private m_isPressed As Boolean

        Public Sub New()
            TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
            IsFlat = True
        End Sub

        Public Property IsFlat() As Boolean
            Get
                Return FlatStyle = System.Windows.Forms.FlatStyle.Flat
            End Get
            Set(ByVal value As Boolean)
                FlatStyle = If(value, System.Windows.Forms.FlatStyle.Flat, System.Windows.Forms.FlatStyle.Standard)
                FlatAppearance.BorderSize = If(value, 0, 1)
            End Set
        End Property

        Public Property IsPressed() As Boolean
            Get
                Return m_isPressed
            End Get
            Set(ByVal value As Boolean)
                m_isPressed = value
                BackColor = If(value, System.Drawing.SystemColors.ControlDark, System.Drawing.SystemColors.Control)
            End Set
        End Property
    End Class
End Namespace
