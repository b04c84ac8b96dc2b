''' <summary>
''' Runs the agent as the host does: created by its ProgId, on workflow data made from a batch.
''' </summary>
Public Class AgentTests
    ' A document marked Indexed, with the note up to its minimum.
    Private Const MARKED As String = "True Validation skipped because the automatic recognition confidence of all index fields for all documents is at least "
    Private m_oDocuments As List(Of XmlElement)

    ' A document with one automatically recognised index field for each confidence.
    Private Function Document(ParamArray sConfidences() As String) As XElement
        Return <Document><IndexFields><%= From c In sConfidences Select <IndexField Confidence=<%= c %> RecognitionType="0"/> %></IndexFields></Document>
    End Function

    ' A batch closing sModule towards sState, whose batch class stores sMinimum (nothing when
    ' it is Nothing), and whose modules after sModule are Validation, Verification and Export.
    Private Function Batch(oDocuments As XElement(), Optional sMinimum As String = "90", Optional sModule As String = "fp.exe", Optional sState As String = "Ready") As ACWorkflowData
        Dim oBatch As New XmlDocument
        oBatch.LoadXml((<Workflow CurrentModule=<%= sModule %> NextState=<%= sState %>>
                            <Modules><Module ID=<%= sModule %>/><Module ID="index.exe"/><Module ID="verify.exe"/><Module ID="release.exe"/></Modules>
                            <Setup><BatchClasses><BatchClass><BatchClassCustomStorageStrings>
                                <%= If(sMinimum Is Nothing, Nothing, <BatchClassCustomStorageString Name="Kofax.ACWFSample.NET.Confidence" Value=<%= sMinimum %>/>) %>
                            </BatchClassCustomStorageStrings></BatchClass></BatchClasses></Setup>
                            <Runtime><Batch><Documents><%= oDocuments %></Documents></Batch></Runtime>
                        </Workflow>).ToString())
        m_oDocuments = oBatch.SelectNodes("//Document").Cast(Of XmlElement).ToList()
        Return New ACWorkflowData(oBatch)
    End Function

    ' Runs the agent on the batch and returns its next module.
    Private Function Run(oWorkflowData As ACWorkflowData) As String
        Dim oAgent As IACWorkflowAgent = CreateObject("VBNetTst.VBNetWFAgent")
        oAgent.ProcessWorkflow(oWorkflowData)
        Return oWorkflowData.NextModule.ID
    End Function

    ' Each document's Indexed mark and note, " " for a document left as it was.
    Private Function Marks() As String()
        Return m_oDocuments.Select(Function(d) d.GetAttribute("Indexed") & " " & d.GetAttribute("Note")).ToArray()
    End Function

    ' How many of the stand-in's COM objects are still held.
    Private Function Held() As Integer
        Return GetType(ACWorkflowData).Assembly.GetType("Kofax.ACWFLib.ComObjects").GetField("Targets", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing).Count
    End Function

    <Fact>
    Public Sub FullyConfidentBatchIsIndexedAndSkipsValidationAndVerification()
        ' What earlier tests left to the finalizer is let go first, so only this run counts.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Dim lHeld = Held()
        Assert.Equal("release.exe", Run(Batch({Document("97", "90"), Document("95")})))
        Assert.Equal({MARKED & "90%", MARKED & "90%"}, Marks())
        Assert.Equal(lHeld, Held())
    End Sub

    <Fact>
    Public Sub MixedBatchMarksOnlyConfidentDocumentsAndKeepsValidation()
        Dim oManual = <Document><IndexFields><IndexField Confidence="99" RecognitionType="1"/></IndexFields></Document>
        Assert.Equal("index.exe", Run(Batch({Document("97", "89"), oManual, Document("97")})))
        Assert.Equal({" ", " ", MARKED & "90%"}, Marks())
    End Sub

    <Fact>
    Public Sub MinimumIsReadAsStoredOrDefaultsTo95()
        Dim oSetup = Batch({}, "085").ExtractSetupACDataElement(0)
        Dim oBatchClass = oSetup.FindChildElementByName("BatchClasses").FindChildElementByName("BatchClass")
        Assert.Equal("085", New WFAgent.net.VBNetWFAgent().GetMinimumConfidence(oBatchClass))

        Assert.Equal("index.exe", Run(Batch({Document("95"), Document("94")}, Nothing)))
        Assert.Equal({MARKED & "95%", " "}, Marks())
    End Sub

    <Fact>
    Public Sub BatchesThatAreNotTheAgentsAreLeftAsTheyWere()
        For Each oBatch As Func(Of ACWorkflowData) In {Function() Batch({Document("97")}, sModule:="scan.exe"), Function() Batch({Document("97")}, sState:="Error"), Function() Batch({Document("97")}, "-1")}
            Assert.Equal("index.exe", Run(oBatch()))
            Assert.Equal({" "}, Marks())
        Next
        Assert.Equal("release.exe", Run(Batch({Document("97")}, sModule:="ACIRSA.exe")))
        Assert.Equal({MARKED & "90%"}, Marks())
    End Sub

    <Fact>
    Public Sub BadDataShowsTheErrorAndReachesTheCaller()
        For Each oBatch As Func(Of ACWorkflowData) In {Function() Batch({Document("97")}, "high"), Function() Batch({Document("97", "")})}
            Dim oWorkflowData = oBatch()
            Dim sShown As String = Nothing
            Dim oTimer As New Timer With {.Interval = 100}
            AddHandler oTimer.Tick, Sub()
                                        For Each oBox As Form In Application.OpenForms.Cast(Of Form).ToList()
                                            sShown = oBox.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(oBox)
                                            oBox.Close()
                                        Next
                                    End Sub
            oTimer.Start()
            Dim oException = Assert.ThrowsAny(Of InvalidCastException)(Function() Run(oWorkflowData))
            oTimer.Stop()
            Assert.Equal("Application error: " & oException.Message, sShown)
            Assert.All(Marks(), Sub(m) Assert.Equal(" ", m))
        Next
    End Sub
End Class
