Imports Microsoft.Web.Services3
Imports Microsoft.Web.Services3.Design

''' <summary>
''' Policy assertion that adds CustomExtraHeaderOutFilter to outgoing client messages only.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Friend Class CustomExtraHeaderAssertion
    Inherits PolicyAssertion

    Private m_extraHeaderElements As ArrayList

    ''' <summary>
    ''' The list is shared by reference with every filter created, so later changes to it reach
    ''' later messages.
    ''' </summary>
    Public Sub New(extraHeaderElements As ArrayList)
        MyBase.New()
        m_extraHeaderElements = extraHeaderElements
    End Sub

    'Override the method that creates a SoapOutputFilter when the client tries 
    'to send a SOAP message 
    Public Overrides Function CreateClientOutputFilter(context As FilterCreationContext) As SoapFilter
        'Return an instance of our custom filter
        Return New CustomExtraHeaderOutFilter(m_extraHeaderElements)
    End Function

    Public Overrides Function CreateServiceInputFilter(context As FilterCreationContext) As SoapFilter
        Return Nothing
    End Function

    Public Overrides Function CreateServiceOutputFilter(context As FilterCreationContext) As SoapFilter
        Return Nothing
    End Function

    Public Overrides Function CreateClientInputFilter(context As FilterCreationContext) As SoapFilter
        Return Nothing
    End Function
End Class
