Imports System.Runtime.InteropServices
Imports Kofax.ACWFLib
Imports Kofax.DBLiteOpt

<ClassInterface(ClassInterfaceType.None), CLSCompliant(False)> _
<ProgId("VBNetTst.VBNetWFAgent")> _
<Guid("76F012CD-9B8A-483a-B3A8-2131A4519BC9")> _
Partial Public Class VBNetWFAgent
    Implements IACWorkflowAgent
    ''' <summary>
    ''' Only used during development stage
    ''' </summary> 
    Private Const THIS_FILE As String = "SampleWorkflowAgent"
    '' Sets the option hint if necessary; however, in this scenario this option hint is not needed
    Private Const lNO_HINTS As Short = 0

    ''' <summary>
    ''' Shared between the per-field checks and the per-document and batch-level decisions
    ''' below.
    ''' </summary>
    Private m_bAllIndexFieldsInDocumentAreConfident As Boolean
    Private m_bAllDocumentsInBatchAreConfident As Boolean
    ' 95 is set as a constant for illustration purposes only, other values may be used in the future
    Private Const lDEFAULT_CONFIDENCE As Short = 95

    '
    ' The following constants shall be exposed by Kofax Capture Admin
    '

    '' The names must match those for the batch class custom storage strings in Kofax Capture
    Private Const strCUSTOM_STORAGE_NAME As String = "Kofax.ACWFSample.NET.Confidence"

    '' These server IDs are associated with Recognition Server and Verification.
    '' Before using them in customer code they must be registered in Kofax Capture Admin
    Private Const strRECOGNITION_SERVER_ID As String = "fp.exe"
    Private Const strVALIDATION_ID As String = "index.exe"
    Private Const strVERIFICATION_ID As String = "verify.exe"
    Private Const strACI_SERVER_ID As String = "ACIRSA.exe"

    Private Const strMANUAL As String = "1" '' Manual recognition flag - please refer to SDK Help for more information.

    '' The note written to each document whose index fields are all confident
    Private Const strBATCH_NOTE As String = "Validation skipped because the automatic recognition confidence of all index fields for all documents is at least "

    ''' <summary>
    ''' Checks every index field of every document against the minimum confidence, marks each
    ''' fully confident document as indexed, and changes the batch's route only when every
    ''' document passes.
    ''' </summary>
    Public Sub ProcessWorkflow(ByRef oWorkflowData As ACWorkflowData) Implements IACWorkflowAgent.ProcessWorkflow
        Dim oDocumentsACDataElement As ACDataElement = Nothing
        Dim oDocumentACDataElement As ACDataElement = Nothing
        Dim oBatchACDataElement As ACDataElement = Nothing
        Dim oBatchClassesACDataElement As ACDataElement = Nothing
        Dim oBatchClassCollection As ACDataElementCollection = Nothing
        Dim oDocumentACDataElementCollection As ACDataElementCollection = Nothing
        Dim oIndexFieldACDataElement As ACDataElement = Nothing
        Dim oIndexFieldsACDataElement As ACDataElement = Nothing
        Dim oIndexFieldACDataElementCollection As ACDataElementCollection = Nothing
        Dim oSetupActiveBatchClassACDataElement As ACDataElement = Nothing
        Dim oRuntimeActiveBatchClassACDataElement As ACDataElement = Nothing
        Try
            ' Immediately return out of the agent script if batch does not pertain to this server ID
            If oWorkflowData.CurrentModule.ID <> strRECOGNITION_SERVER_ID And oWorkflowData.CurrentModule.ID <> strACI_SERVER_ID Then
                Return
            End If

            ' Since batches can get stuck in error queues this is one way to ensure proper
            ' routing of batches to their proper queues and which will help prevent
            ' endless error routing - endless error routing can occur when batches get stuck
            ' in the scripts
            If oWorkflowData.NextState.Name <> "Ready" Then
                Return
            End If

            ' These flags are instance fields and keep their values between calls, so they
            ' must be reset on every run before any document is checked.
            m_bAllDocumentsInBatchAreConfident = True
            m_bAllIndexFieldsInDocumentAreConfident = True

            oSetupActiveBatchClassACDataElement = oWorkflowData.ExtractSetupACDataElement(lNO_HINTS)
            oRuntimeActiveBatchClassACDataElement = oWorkflowData.ExtractRuntimeACDataElement(2)
            oBatchACDataElement =
                oRuntimeActiveBatchClassACDataElement.FindChildElementByName("Batch")
            oBatchClassesACDataElement =
                oSetupActiveBatchClassACDataElement.FindChildElementByName("BatchClasses")
            oBatchClassCollection =
                oBatchClassesACDataElement.FindChildElementsByName("BatchClass")

            ' there is only one batch class for building agents in the script
            ' "1" is used because the collection starts at 1
            Marshal.ReleaseComObject(oBatchClassesACDataElement)
            oBatchClassesACDataElement = Nothing
            oBatchClassesACDataElement = oBatchClassCollection.Item(1)
            '' Extract the minimum confidence value.  If there are no confidence values, the script returns the default confidence
            Dim lMinimumConfidence As Integer = CInt(GetMinimumConfidence(oBatchClassesACDataElement))

            ' A negative stored value is the only way to switch the check off, because a
            ' missing setting comes back as 95 rather than a negative number. A stored value
            ' that is not numeric makes CInt throw on the line above and ends in the Catch
            ' below. This early return still passes through Finally, which releases the
            ' elements already fetched.
            If (lMinimumConfidence < 0) Then
                'Not configured: leave the batch for full validation
                Return
            End If

            oDocumentsACDataElement =
                oBatchACDataElement.FindChildElementByName("Documents")

            oDocumentACDataElementCollection =
                oDocumentsACDataElement.FindChildElementsByName("Document")

            'Iterate through all documents and check their Index fields
            For Each oDocumentACDataElement In oDocumentACDataElementCollection
                ' Reset for each document so that one failing document does not stop later
                ' confident documents from being marked.
                m_bAllIndexFieldsInDocumentAreConfident = True
                oIndexFieldsACDataElement =
                    oDocumentACDataElement.FindChildElementByName("IndexFields")

                oIndexFieldACDataElementCollection =
                    oIndexFieldsACDataElement.FindChildElementsByName("IndexField")

                'Iterate through all IndexFields in this Document and compare against the minimum confidence value
                For Each oIndexFieldACDataElement In oIndexFieldACDataElementCollection
                    ' A manually recognised field counts as not confident whatever its stored
                    ' confidence, so its Confidence attribute is never read.
                    If oIndexFieldACDataElement.AttributeValue("RecognitionType") _
                        = strMANUAL Then
                        m_bAllDocumentsInBatchAreConfident = False
                        m_bAllIndexFieldsInDocumentAreConfident = False
                    Else
                        Dim sConfidence As Short =
                            CShort(oIndexFieldACDataElement.AttributeValue("Confidence"))
                        ' The minimum is inclusive: with a minimum of 95, a confidence of 95
                        ' passes and 94 fails. A Confidence that is not a whole number within
                        ' Short range makes CShort throw, which ends the run through the Catch
                        ' below.
                        If sConfidence < lMinimumConfidence Then
                            m_bAllIndexFieldsInDocumentAreConfident = False
                            m_bAllDocumentsInBatchAreConfident = False
                        End If
                    End If
                    ' Setting the variable to Nothing after each release keeps Finally from
                    ' releasing the same object a second time.
                    Marshal.ReleaseComObject(oIndexFieldACDataElement)
                    oIndexFieldACDataElement = Nothing
                Next
                ' A document with no index fields never clears this flag, so it still gets the
                ' note and is marked indexed.
                If m_bAllIndexFieldsInDocumentAreConfident = True Then
                    ' With a minimum of 95 the note ends in "at least 95%".
                    oDocumentACDataElement.AttributeValue("Note") = _
                        strBATCH_NOTE & lMinimumConfidence & "%"
                    oDocumentACDataElement.AttributeValue("Indexed") _
                        = True
                End If
                Marshal.ReleaseComObject(oIndexFieldACDataElementCollection)
                oIndexFieldACDataElementCollection = Nothing
                Marshal.ReleaseComObject(oIndexFieldsACDataElement)
                oIndexFieldsACDataElement = Nothing
                Marshal.ReleaseComObject(oDocumentACDataElement)
                oDocumentACDataElement = Nothing
            Next
            ' A batch with no documents also leaves this flag True and so is rerouted.
            ' Documents already marked indexed keep that mark even when the batch is not
            ' rerouted.
            If m_bAllDocumentsInBatchAreConfident = True Then
                AlterWorkflow(oWorkflowData)
            End If
        Catch oException As Exception
            MsgBox("Application error: " & oException.Message)
            ' Throw with no argument rethrows the original exception with its stack trace, so
            ' the caller still sees the failure after the message.
            Throw
        Finally
            ' Finally releases whatever is still held, in reverse order of acquisition,
            ' whether the run completed, returned early or threw.
            If Not (oIndexFieldACDataElement Is Nothing) Then
                Marshal.ReleaseComObject(oIndexFieldACDataElement)
                oIndexFieldACDataElement = Nothing
            End If
            If Not (oIndexFieldACDataElementCollection Is Nothing) Then
                Marshal.ReleaseComObject(oIndexFieldACDataElementCollection)
                oIndexFieldACDataElementCollection = Nothing
            End If
            If Not (oIndexFieldsACDataElement Is Nothing) Then
                Marshal.ReleaseComObject(oIndexFieldsACDataElement)
                oIndexFieldsACDataElement = Nothing
            End If
            If Not (oDocumentACDataElement Is Nothing) Then
                Marshal.ReleaseComObject(oDocumentACDataElement)
                oDocumentACDataElement = Nothing
            End If
            If Not (oDocumentACDataElementCollection Is Nothing) Then
                Marshal.ReleaseComObject(oDocumentACDataElementCollection)
                oDocumentACDataElementCollection = Nothing
            End If
            If Not (oDocumentsACDataElement Is Nothing) Then
                Marshal.ReleaseComObject(oDocumentsACDataElement)
                oDocumentsACDataElement = Nothing
            End If
            If Not (oBatchClassCollection Is Nothing) Then
                Marshal.ReleaseComObject(oBatchClassCollection)
                oBatchClassCollection = Nothing
            End If
            If Not (oBatchClassesACDataElement Is Nothing) Then
                Marshal.ReleaseComObject(oBatchClassesACDataElement)
                oBatchClassesACDataElement = Nothing
            End If
            If Not (oBatchACDataElement Is Nothing) Then
                Marshal.ReleaseComObject(oBatchACDataElement)
                oBatchACDataElement = Nothing
            End If
            If Not (oRuntimeActiveBatchClassACDataElement Is Nothing) Then
                Marshal.ReleaseComObject(oRuntimeActiveBatchClassACDataElement)
                oRuntimeActiveBatchClassACDataElement = Nothing
            End If
            If Not (oSetupActiveBatchClassACDataElement Is Nothing) Then
                Marshal.ReleaseComObject(oSetupActiveBatchClassACDataElement)
                oSetupActiveBatchClassACDataElement = Nothing
            End If
        End Try

    End Sub

    '
    ' Helper methods below
    '
    Public Sub AlterWorkflow(ByRef oWorkflowData As ACWorkflowData)
        ' Sends the batch past Validation and Verification, which checks what Validation keyed:
        ' to the first of the modules after the current one that is neither. When there is none
        ' the route stays as it is.
        For Each oModule In oWorkflowData.PossibleModules
            If oModule.ID <> strVALIDATION_ID And oModule.ID <> strVERIFICATION_ID Then
                oWorkflowData.NextModule = oModule
                Return
            End If
        Next
    End Sub

    Public Function GetMinimumConfidence(ByRef oBatchClassElement As ACDataElement) As Object
        ' Returns the batch class's stored confidence value as it is, or the default of 95
        ' when any lookup fails, such as when the custom storage string is absent. The caller
        ' converts the result to a number.
        Dim oBatchClassCustomStorageStringsElement As ACDataElement = Nothing
        Dim oBatchClassCustomStorageStringElement As ACDataElement = Nothing
        Try

            oBatchClassCustomStorageStringsElement =
                oBatchClassElement.FindChildElementByName("BatchClassCustomStorageStrings")

            oBatchClassCustomStorageStringElement =
                oBatchClassCustomStorageStringsElement.FindChildElementByAttribute _
                ("BatchClassCustomStorageString", "Name", strCUSTOM_STORAGE_NAME)

            ' The value is read before Finally releases the element it came from.
            Return (oBatchClassCustomStorageStringElement.AttributeValue("Value"))

        Catch
            'No confidence value configured: use the default
            Return lDEFAULT_CONFIDENCE
        Finally
            If Not (oBatchClassCustomStorageStringElement Is Nothing) Then
                Marshal.ReleaseComObject(oBatchClassCustomStorageStringElement)
                oBatchClassCustomStorageStringElement = Nothing
            End If
            If Not (oBatchClassCustomStorageStringsElement Is Nothing) Then
                Marshal.ReleaseComObject(oBatchClassCustomStorageStringsElement)
                oBatchClassCustomStorageStringsElement = Nothing
            End If
        End Try
    End Function

End Class
