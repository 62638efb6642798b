Imports System.Data.Linq
Imports System.Data.Linq.Mapping
Imports MySqlConnector

''' <summary>
''' LINQ to SQL context of the loyalty database (schema.sql), opened on MariaDB in place of SQL Server.
''' </summary>
Public Class dcSplioDataContext
    Inherits DataContext

    ''' <summary>
    ''' Each context opens its own MySqlConnection. The tests create a context per operation inside
    ''' Using, so no context outlives its work.
    ''' </summary>
    Public Sub New(connection As String)
        MyBase.New(New MySqlConnection(connection))
    End Sub

    ''' <summary>
    ''' GetTable returns the table that the attributes below describe. The SQL is built and run only
    ''' when a query on it is enumerated.
    ''' </summary>
    Public ReadOnly Property CarteFidels As Table(Of CarteFidel)
        Get
            Return GetTable(Of CarteFidel)()
        End Get
    End Property

    Public ReadOnly Property FournMag As Table(Of FournMag)
        Get
            Return GetTable(Of FournMag)()
        End Get
    End Property

    Public ReadOnly Property Caisse As Table(Of Caisse)
        Get
            Return GetTable(Of Caisse)()
        End Get
    End Property

    Public ReadOnly Property Ticket As Table(Of Ticket)
        Get
            Return GetTable(Of Ticket)()
        End Get
    End Property

    Public ReadOnly Property TicketLigne As Table(Of TicketLigne)
        Get
            Return GetTable(Of TicketLigne)()
        End Get
    End Property

    Public ReadOnly Property Article As Table(Of Article)
        Get
            Return GetTable(Of Article)()
        End Get
    End Property
End Class

''' <summary>
''' A Column attribute with no Name maps a field to the column of the same name. Only moisNaiss and
''' anneeNaiss can read a NULL; the other value-type fields need non-null columns.
''' </summary>
<Table(Name:="CarteFidel")>
Public Class CarteFidel
    <Column(IsPrimaryKey:=True)> Public id As Integer
    <Column> Public email As String
    <Column> Public numInterne As String
    <Column> Public prenom As String
    <Column> Public nom As String
    <Column> Public mobileNorm As String
    <Column> Public dateCreation As DateTime
    <Column> Public dateModif As DateTime
    <Column> Public intitule As Int16
    <Column> Public idMag As Integer
    <Column> Public telNorm As String
    <Column> Public adr As String
    <Column> Public adr2 As String
    <Column> Public cp As String
    <Column> Public ville As String
    <Column> Public pays As String
    ''' <summary>
    ''' The tests store a month and a two-digit year together here: 1285 comes out in the contacts
    ''' export as 12 and 85.
    ''' </summary>
    <Column> Public moisNaiss As Integer?
    <Column> Public anneeNaiss As Integer?
    <Column> Public observations As String
    <Column> Public nbrPassages As Integer
    <Column> Public nbrArticles As Integer
    <Column> Public totMontant As Decimal
    <Column> Public isWrongMobile As Boolean
    <Column> Public isOptOut As Boolean
    <Column> Public isMailOptOut As Boolean
    <Column> Public provenance As String
End Class

''' <summary>
''' In the tests, rows of type 2 reach the stores export and the type 1 row does not.
''' </summary>
<Table(Name:="FournMag")>
Public Class FournMag
    <Column(IsPrimaryKey:=True)> Public id As Integer
    <Column> Public raison_sociale As String
    <Column> Public type As Integer
End Class

<Table(Name:="Caisse")>
Public Class Caisse
    <Column(IsPrimaryKey:=True)> Public id As Integer
    <Column> Public idMag As Integer
    <Column> Public closed As Boolean
    ''' <summary>
    ''' The brackets are needed because Date is a Visual Basic keyword.
    ''' </summary>
    <Column> Public [date] As DateTime
End Class

''' <summary>
''' The context has no property for this table. It is reached through Ticket.Vendeur, or through
''' GetTable(GetType(Vendeur)) as the test helper does.
''' </summary>
<Table(Name:="Vendeur")>
Public Class Vendeur
    <Column(IsPrimaryKey:=True)> Public id As Integer
    <Column> Public nom As String
    <Column> Public prenom As String
End Class

<Table(Name:="Ticket")>
Public Class Ticket
    <Column(IsPrimaryKey:=True)> Public id As Integer
    <Column> Public idCaisse As Integer
    <Column> Public idFidel As Integer
    <Column> Public idVendeur As Integer
    <Column> Public optionTicket As Integer
    <Column> Public heure As DateTime
    <Column> Public montant As Decimal

    ''' <summary>
    ''' LINQ to SQL fills this field through the Storage name. On the first read of Vendeur it loads
    ''' the row whose id equals idVendeur, so the context must still be open then.
    ''' </summary>
    Private _vendeur As EntityRef(Of Vendeur)
    <Association(Storage:="_vendeur", ThisKey:="idVendeur", OtherKey:="id", IsForeignKey:=True)>
    Public Property Vendeur As Vendeur
        Get
            Return _vendeur.Entity
        End Get
        Set(value As Vendeur)
            _vendeur.Entity = value
        End Set
    End Property
End Class

<Table(Name:="TicketLigne")>
Public Class TicketLigne
    <Column(IsPrimaryKey:=True)> Public id As Integer
    <Column> Public idTicket As Integer
    <Column> Public idArticle As Long
    ''' <summary>
    ''' A NULL discount becomes an empty field in the order-items export, as in
    ''' "100;5;60.00;;20.00".
    ''' </summary>
    <Column> Public remise As Decimal?
    ''' <summary>
    ''' The tests treat TVA as a percentage included in pVente. A 120 line at 20 holds 120 × 0.2 /
    ''' 1.2 = 20 of tax.
    ''' </summary>
    <Column> Public TVA As Decimal
    <Column> Public pVente As Decimal
End Class

<Table(Name:="Article")>
Public Class Article
    <Column(IsPrimaryKey:=True)> Public id As Long
    <Column> Public libelle As String
    <Column> Public pVente As Decimal
End Class
