' Implements the ISAFObject interface for WPVacation by answering a few attributes itself and
' forwarding everything else to an inner object held in mData. SAFConnect must be set first: it
' creates that inner object from the connection, links it back to this instance and calls
' InitFields, so Attributes and Tag rely on it. Parent is kept locally in mParent rather than on
' the inner object.
Option Compare Text
Option Explicit On
Option Strict On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib.SAFParamsTypeEnum
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

Partial Public Class WPVacation
    Implements ISAFObject
#Region "Fields"
#End Region
#Region "ISAFObject Interface"

    Private Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(value As ISAFConnect)
            mSAFConnect = value
            ' The inner object is built only once; later assignments replace mSAFConnect here but
            ' leave mData and the connection it was given unchanged.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property Attributes(index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Dim par As ISAFParams
            Dim tArr(,) As Object
            Select Case index
                Case ISAFObjectAttributeEnum.SAFDefaultGroups
                    par = mSAFConnect.Parent.newISAFParams
                    ParamsValue(par, "Clustered") = "ID"
                    ParamsValue(par, "Primary") = "ID"
                    Return par
                Case ISAFObjectAttributeEnum.SAFSubClassKeysDescription
                    ' VB array bounds are inclusive, so this gives four rows of three columns;
                    ' each row holds a sub-class name, the key column IDWPVACATION and a False
                    ' flag.
                    ReDim tArr(3, 2)
                    tArr(0, 0) = "WPVacationRow"
                    tArr(0, 1) = "IDWPVACATION"
                    tArr(0, 2) = False
                    tArr(1, 0) = "WPVacationYear"
                    tArr(1, 1) = "IDWPVACATION"
                    tArr(1, 2) = False
                    tArr(2, 0) = "WPVacationMonth"
                    tArr(2, 1) = "IDWPVACATION"
                    tArr(2, 2) = False
                    tArr(3, 0) = "WPVacationAmount"
                    tArr(3, 1) = "IDWPVACATION"
                    tArr(3, 2) = False
                    Return tArr
                Case ISAFObjectAttributeEnum.SAFErrorDescription
                    Return mErrorDescription
                Case ISAFObjectAttributeEnum.SAFValidFlag
                    Return False
                Case ISAFObjectAttributeEnum.SAFResolveFlag
                    Return False
                Case ISAFObjectAttributeEnum.SAFAppCode
                    Return 3148
            End Select

            ' Any attribute index not matched above is answered by the inner object.
            Return CType(mData, ISAFObject).Attributes(index)
        End Get
        Set(value As Object)
            ' Reference values other than strings go through the Attributes property setter, while
            ' strings and value types go through let_Attributes.
            If IsReference(value) AndAlso Not TypeOf (value) Is String Then
                CType(mData, ISAFObject).Attributes(index) = value
            Else
                CType(mData, ISAFObject).let_Attributes(index, CType(value, Object))
            End If
        End Set
    End Property

    Private Property Tag As Object Implements ISAFObject.Tag
        Get
            ' Tag lives on the inner object, so mData is Nothing here until SAFConnect has been
            ' set.
            Return mData.Tag
        End Get
        Set(value As Object)
            mData.Tag = value
        End Set
    End Property

    Private Property Parent As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(value As ISAFObject)
            mParent = value
        End Set
    End Property

#End Region
End Class
