' Interface for results that carry a ResponseInfo; Visual Basic treats Wcf and WCF as one
' namespace.
Namespace Wcf
Public Interface Generic_Response
    Property ResponseInfo As SSTools.LogHelper.ResponseInfo
End Interface

End Namespace
