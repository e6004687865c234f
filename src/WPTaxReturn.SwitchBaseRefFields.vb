' Declares, in partial class WPTaxReturn, a function taking an ISAFParams argument by reference.
Option Explicit On

Imports Mellaria.SAF.SAFParamsTypeLib

Partial Public Class WPTaxReturn
#Region "ISAFObject Membres"


    Public Function SwitchBaseRefFields(ByRef pParams As ISAFParams) As Object

    End Function


#End Region

End Class
