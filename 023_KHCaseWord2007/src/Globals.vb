' Holds shared references for the add-in: the add-in instance, the Word application factory and
' the ribbon collection. The add-in and the factory can each be assigned only once, and a second
' assignment throws NotSupportedException. Ribbons are built lazily from the factory's ribbon
' factory, so Factory must be set before Ribbons is first read.
Option Strict Off
Option Explicit On

Imports System
Imports System.Diagnostics
Imports System.Runtime.InteropServices

<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "11.0.0.0"),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
Friend NotInheritable Class Globals
    
    Private Shared _ThisAddIn As ThisAddIn
    
    Private Shared _factory As Global.Microsoft.Office.Tools.Word.ApplicationFactory
    
    Private Shared _ThisRibbonCollection As ThisRibbonCollection
    
    ''' <summary>
    ''' The private constructor stops instances from being created, so all access goes through the
    ''' shared members.
    ''' </summary>
    Private Sub New()
        MyBase.New
    End Sub
    
    Friend Shared Property ThisAddIn() As ThisAddIn
        Get
            Return Globals._ThisAddIn
        End Get
        Set
            If (Globals._ThisAddIn Is Nothing) Then
                Globals._ThisAddIn = value
            Else
                Throw New NotSupportedException
            End If
        End Set
    End Property
    
    Friend Shared Property Factory() As Global.Microsoft.Office.Tools.Word.ApplicationFactory
        Get
            Return Globals._factory
        End Get
        Set
            If (Globals._factory Is Nothing) Then
                Globals._factory = value
            Else
                Throw New NotSupportedException
            End If
        End Set
    End Property
    
    Friend Shared ReadOnly Property Ribbons() As ThisRibbonCollection
        Get
            If (Globals._ThisRibbonCollection Is Nothing) Then
                ' The collection is built on the first read and stored, so every later read
                ' returns that same instance.
                Globals._ThisRibbonCollection = New ThisRibbonCollection(Globals._factory.GetRibbonFactory)
            End If
            Return Globals._ThisRibbonCollection
        End Get
    End Property
End Class
