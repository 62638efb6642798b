''' <summary>
''' Settings read from Settings.xml beside the program.
''' </summary>
Public Class Config
    Public ConnectionString As String
    Public PrestaShopFTPServer As String
    Public PrestaShopFTPPort As Integer
    Public PrestaShopFTPUser As String
    Public PrestaShopFTPPassword As String
    Public PrestaShopFTPDownloadDirectory As String
    Public SplioFTPServer As String
    Public SplioFTPPort As Integer
    Public SplioFTPUser As String
    Public SplioFTPPassword As String
    Public SplioFTPKnownHostsFile As String
    Public SplioFTPUploadDirectory As String
    Public SplioFTPOptOutDir As String
    Public GenerateAllFidel As Boolean
    Public DaysToGenerate As Integer
    Public FTPDoTransfer As Boolean
    Public idMagWeb As Integer
    Public idArtSpeciaux As String
    Public headers As New List(Of OutputHeader)
End Class

''' <summary>
''' Header line of one output file. SyvozaFields lists the database fields behind its columns.
''' </summary>
Public Class OutputHeader
    Public OutputType As OutputFileType
    Public FileHeader As String
    Public SyvozaFields As String
End Class

Public Enum OutputFileType
    Contacts
    Stores
    Products
    Orders
    OrderItems
End Enum
