' Stand-in for the maker's common library ETSCommonApp (not to be had): only the status codes
' that 002_DormeRia returns (clsMain.ETR_TypeFunctions.eRet).

''' <summary>
''' Holds the common status codes of the toolkit.
''' </summary>
Public Class clsMain

    ''' <summary>
    ''' Groups the type definitions shared by the tools.
    ''' </summary>
    Public Class ETR_TypeFunctions

        ''' <summary>
        ''' Result codes of a tool run, the same family the gCommon modules document:
        ''' -1 success, 1000099 a step failed (here: a layer or surface could not be opened or
        ''' created), 1000098 an exception was caught.
        ''' </summary>
        Public Enum eRet As Integer
            OK = -1
            ETR_ErrorOther = 1000098
            ETR_ErrorLayerNotExist = 1000099
        End Enum

    End Class

End Class
