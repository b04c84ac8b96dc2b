' Stands in for the capture host, which can't be had here: closes the module of one batch, read
' from the XML file named on the command line, by running the workflow agent on it the way the
' host does, then prints where the batch goes next and its runtime data as the agent left it.
' An error from the agent ends the run with a non-zero exit, as the host puts such a batch in
' its error queue.
Module CaptureHost
    Function Main(args() As String) As Integer
        Dim oBatch As New XmlDocument
        oBatch.Load(args(0))
        Dim oWorkflowData As New ACWorkflowData(oBatch)
        Dim oAgent As IACWorkflowAgent = CreateObject("VBNetTst.VBNetWFAgent")
        Try
            oAgent.ProcessWorkflow(oWorkflowData)
        Catch oException As Exception
            Console.Error.WriteLine("Batch sent to the error queue: " & oException.Message)
            Return 1
        End Try
        Console.WriteLine("Next module: " & oWorkflowData.NextModule.ID & " (" & oWorkflowData.NextModule.Name & ")")
        Console.WriteLine(oBatch.DocumentElement("Runtime").OuterXml)
        Return 0
    End Function
End Module
