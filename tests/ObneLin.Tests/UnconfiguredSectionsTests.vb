''' <summary>
''' Checks that Customers, Subdivisions, Book Vault and Historical Index each log a stopped line
''' when run without a source table, and that the run continues past them.
''' </summary>
Public Class UnconfiguredSectionsTests

    <Fact>
    Public Sub SectionsWithoutASourceTableStopAndTheRunGoesOn()
        Using conversion As New Conversion()
            Dim log = conversion.Run("Customers", "Subdivisions", "Book Vault", "Historical Index")
            For Each section In {"Customers", "Subdivisions", "Book Vault", "Historical Index"}
                Assert.Contains(log, Function(line) line.Contains(section & " stopped: "))
            Next
        End Using
    End Sub

End Class
