' Declares the form's SQL Server connection fields and three flags that start False, with a
' constructor that only calls InitializeComponent.
Imports System
Imports IXVINOR_ClassLib.General
Imports LorriNo
Imports IXVINOR_GeneralServiceSettings
Imports System.Data.SqlClient


Partial Public Class frmPlanif
    Inherits Form

    Public ServerName As String = "localhost"
    ''' <summary>
    ''' Created with no connection string, so one must be set before it is opened.
    ''' </summary>
    Public cnSQL As New SqlConnection
    Private isAfter As Boolean = False
    Private jetonEnCours As Boolean = False
    Private loadExport As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
