''' <summary>
''' Public fields shared across the program for connection, user, option and status data and the
''' main helper objects; only ShareDocs is created here, and the other fields hold Nothing or
''' defaults until assigned.
''' </summary>
Module SharedState
    Public ConnectionState As CESTypeConnState
    Public AclRule As CESType_AclRule
    Public User As ESUser
    Public Home As ESHome
    Public XlMain As ESClient10.ESXlMain
    Public ServerManager As PictureSource
    Public UserOption As CESType_UserOption
    Public StatusText As String
    Public [Operator] As ESClient10.xlOperator
    Public ShareDocs As New ESClient10.ESShareDocHelper
End Module
