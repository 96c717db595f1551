#Region "Imports"

Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Net.Mail
Imports System.Windows.Forms
Imports C1.Win.C1FlexGrid
Imports System.Math

#End Region

Namespace GUI

    Partial Public Class Form1

#Region " Windows Form Designer generated code "

        ''' <summary>
        ''' InitializeComponent must run after the base constructor so the designer's container
        ''' exists before any other setup.
        ''' </summary>
        Public Sub New()
            MyBase.New()

            'This call is required by the Windows Form Designer.
            InitializeComponent()

            'Add any initialization after the InitializeComponent() call

        End Sub

#End Region

    End Class

End Namespace
