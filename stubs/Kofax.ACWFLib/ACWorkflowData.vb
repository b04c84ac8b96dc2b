' Stands in for the capture host's interop library, which can't be had here: the workflow data
' that the host hands to a workflow agent, made from a batch XML document.

Public Interface IACWorkflowAgent
    Sub ProcessWorkflow(ByRef oWorkflowData As ACWorkflowData)
End Interface

Public Class ACWorkflowModule
    Public Property ID As String
    Public Property Name As String
End Class

Public Class ACWorkflowState
    Public Property Name As String
End Class

''' <summary>
''' The batch closes CurrentModule towards NextState; NextModule starts as the module after it,
''' and PossibleModules holds every module after it, in order.
''' </summary>
Public Class ACWorkflowData
    Private ReadOnly m_oBatch As XmlElement
    Public ReadOnly Property CurrentModule As ACWorkflowModule
    Public Property NextModule As ACWorkflowModule
    Public ReadOnly Property NextState As ACWorkflowState
    Public ReadOnly Property PossibleModules As List(Of ACWorkflowModule)

    Public Sub New(oBatch As XmlDocument)
        m_oBatch = oBatch.DocumentElement
        Dim oModules = m_oBatch.SelectNodes("Modules/Module").Cast(Of XmlElement).Select(
            Function(m) New ACWorkflowModule With {.ID = m.GetAttribute("ID"), .Name = m.GetAttribute("Name")}).ToList()
        Dim lCurrent = oModules.FindIndex(Function(m) m.ID = m_oBatch.GetAttribute("CurrentModule"))
        CurrentModule = oModules(lCurrent)
        PossibleModules = oModules.Skip(lCurrent + 1).ToList()
        NextModule = PossibleModules.FirstOrDefault()
        NextState = New ACWorkflowState With {.Name = m_oBatch.GetAttribute("NextState")}
    End Sub

    Public Function ExtractSetupACDataElement(lHints As Integer) As ACDataElement
        Return Element(m_oBatch("Setup"))
    End Function

    Public Function ExtractRuntimeACDataElement(lHints As Integer) As ACDataElement
        Return Element(m_oBatch("Runtime"))
    End Function
End Class
