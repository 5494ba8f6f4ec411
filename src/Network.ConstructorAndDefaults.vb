' Builds the Network form, releases its designer components on disposal, and sets per-instance
' defaults for size limits, arrow and node text colours, and printer offsets, all as mutable
' fields.
Option Strict Off
Imports System.Math
Imports Microsoft.VisualBasic
Imports Microsoft.VisualBasic.ControlChars
Partial Public Class Network
    Inherits System.Windows.Forms.Form

#Region "API"
    Public Sub New()
        InitializeComponent()
    End Sub
#End Region

#Region "Windows Form Designer generated code"

    ''' <summary>
    ''' Designer components are released only when disposing is true, but the base form's Dispose
    ''' always runs so its own resources are freed.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

#Region "DECLARATIONS OF CONSTANTS"
    ''' <summary>
    ''' These limits are plain fields rather than constants, so they can be changed while the form
    ''' runs.
    ''' </summary>
    Private MAX_NODES As Integer = 15000
    Private MAX_ARROWS As Integer = 200000
#End Region

#Region "DECLARATIONS OF VARIABLES"
    Private GSAE As GraphStructureAnalysisEnvironment = New GraphStructureAnalysisEnvironment

    Private cgDefaultArrowColour As Color = Color.Silver
    Private cgDefaultNodeNameColour As Color = Color.Black
    Private cgDefaultNodeURLColour As Color = Color.Black
    Private igKeyCols As Integer = 1

    Private bgArrowTwinsCalculated As Boolean = False

    Private igPrinterOffsetX As Integer = 0

    Private igPrinterOffsetY As Integer = 0

    Private igPxIn As Integer = 96

#End Region

#Region "PROPERTIES"

#End Region
End Class
