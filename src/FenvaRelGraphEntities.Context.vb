' Entity Framework context exposing one overridable DbSet per mapped entity type, with its
' connection taken from a named configuration entry.
Option Strict On
Option Explicit On

Imports System.Data.Entity
Imports System.Data.Entity.Infrastructure

Partial Public Class FenvaRelGraphEntities
    Inherits DbContext

    Public Sub New()
        ' With the name= prefix, Entity Framework only looks up a connection string of that name
        ' in the application configuration, and construction fails if it is absent.
        MyBase.New("name=FenvaRelGraphEntities")
    End Sub

    Protected Overrides Sub OnModelCreating(modelBuilder As DbModelBuilder)
        ' Throwing here makes any attempt to build the model from these classes by convention
        ' fail, so the model must come from the mapping metadata.
        Throw New UnintentionalCodeFirstException()
    End Sub

    Public Overridable Property Exam() As DbSet(Of Exam)
    Public Overridable Property FailedGraph() As DbSet(Of FailedGraph)
    Public Overridable Property Role() As DbSet(Of Role)
    Public Overridable Property Serial() As DbSet(Of Serial)
    Public Overridable Property UsedGraph() As DbSet(Of UsedGraph)
    Public Overridable Property User() As DbSet(Of User)
    Public Overridable Property UserDetail() As DbSet(Of UserDetail)
    Public Overridable Property UserRole() As DbSet(Of UserRole)

End Class
