Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Data.Entity
Imports System.Data.Entity.ModelConfiguration.Conventions

''' <summary>Das EF6-Modell der Datenbank (Schema: schema.sql) auf MariaDB.</summary>
<DbConfigurationType(GetType(MySql.Data.Entity.MySqlEFConfiguration))>
Public Class IntraSellContext
    Inherits DbContext

    Shared Sub New()
        ' Passing Nothing turns off database initialization, so EF never creates or changes the
        ' schema and the tables must already exist.
        Database.SetInitializer(Of IntraSellContext)(Nothing)
    End Sub

    Public Sub New(connectionString As String)
        MyBase.New(connectionString)
    End Sub

    Public Property Adress As DbSet(Of Adress)
    Public Property Vorgang As DbSet(Of Vorgang)

    Protected Overrides Sub OnModelCreating(modelBuilder As DbModelBuilder)
        ' Table names are the class names as written, Adress and Vorgang, with no plural forms.
        modelBuilder.Conventions.Remove(Of PluralizingTableNameConvention)()
    End Sub
End Class

Public Class Adress
    <Key>
    Public Property IDAdress As Integer
    Public Property Webpdf As String
End Class

Public Class Vorgang
    <Key>
    Public Property IDVorgang As Integer
    Public Property Typ As String
    Public Property Nummer As Integer
    ''' <summary>
    ''' Nullable, so a Vorgang can exist without an issuer or receiver; the ForeignKey attribute
    ''' below ties the Issuer navigation to this column.
    ''' </summary>
    Public Property IDIssuer As Integer?
    <ForeignKey("IDIssuer")>
    Public Overridable Property Issuer As Adress
    Public Property IDReceiver As Integer?
    <ForeignKey("IDReceiver")>
    Public Overridable Property Receiver As Adress
End Class
