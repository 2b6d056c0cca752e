Imports Microsoft.Office.Tools
Imports Microsoft.Office.Tools.Ribbon

''' <summary>
''' Does the Office host's part for an add-in, in place of PowerPoint or Word: creates the add-in with
''' the host's factory, starts it (Initialize, InitializeDataBindings, FinishInitialization, which
''' raises Startup), asks it for its ribbons (which loads them), presses each ribbon button, and shuts
''' the add-in down.
''' Usage: OfficeAddinHost PowerPoint | Word
''' </summary>
Public Module Host

    Public Function Main(ByVal args() As String) As Integer
        Dim oAddIn As AddInBase
        Select Case If(args.Length > 0, args(0).ToLower, "")
            Case "powerpoint"
                oAddIn = New PellaDor.ThisAddIn(New Factory, Nothing)
            Case "word"
                oAddIn = New KHCaseWord2007.ThisAddIn(New Microsoft.Office.Tools.Word.ApplicationFactory, Nothing)
            Case Else
                Console.WriteLine("Usage: OfficeAddinHost PowerPoint | Word")
                Return 1
        End Select

        For Each oRibbon As RibbonBase In Start(oAddIn)
            For Each oTab As RibbonTab In oRibbon.Tabs
                For Each oGroup As RibbonGroup In oTab.Groups
                    Console.WriteLine("Ribbon " & oRibbon.Name & ", tab " & oTab.Label & ", group " & oGroup.Label)
                    PressButtons(oGroup.Items)
                Next
            Next
        Next

        CType(oAddIn, EntryPoint).OnShutdown()
        Console.WriteLine("Shut down " & oAddIn.GetType.FullName)
        Return 0
    End Function

    ''' <summary>Starts the add-in as the host does and returns its ribbons, loaded.</summary>
    Public Function Start(ByVal oAddIn As AddInBase) As IRibbonExtension()
        Dim oEntryPoint As EntryPoint = oAddIn
        oEntryPoint.Initialize()
        oEntryPoint.InitializeDataBindings()
        oEntryPoint.FinishInitialization()
        Console.WriteLine("Started " & oAddIn.GetType.FullName)
        Return CType(oAddIn, IAddInExtension).CreateRibbonObjects()
    End Function

    ''' <summary>Presses each button, also those in menus, in the order the ribbon shows them.</summary>
    Private Sub PressButtons(ByVal aItems As IList(Of RibbonControl))
        For Each oItem As RibbonControl In aItems
            If TypeOf oItem Is RibbonMenu Then
                PressButtons(CType(oItem, RibbonMenu).Items)
            ElseIf TypeOf oItem Is RibbonButton Then
                Console.WriteLine("Pressing " & oItem.Label)
                CType(oItem, RibbonButton).PerformClick()
            End If
        Next
    End Sub

End Module
