' Holds criteria for verification queries: page, category, active state, modification time, type,
' timing and action, defaulting to empty or unset.
Imports QuavaVan.General.Models.Verification

Namespace Queries
Public Class VerifyQueriesCommand
  Public Property PageID As Guid = Guid.Empty
  Public Property CategoryID As Guid = Guid.Empty
  Public Property Active As TriState = TriState.UseDefault
  Public Property ModifiedSince As DateTime?
  Public Property Type As Types?
  Public Property Timing As Timings?
  Public Property Action As Actions?
End Class
End Namespace
