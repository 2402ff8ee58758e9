' Two plain data holders for pricing: one groups the manifest type and record IDs that describe a
' costing lookup, the other pairs a decimal cost with a message that defaults to empty.
Option Strict On
Option Explicit On
Imports System.IO.Path

Imports System.Math
Imports DBStructure
Imports CommonLibrary
Imports CentralHandlerLibrary
Imports DBConnector

Namespace Pricing
Public Class TMS_CostingDetail
    Public ManifestType As e_ManifestJobType
    Public CreditorID As Long
    Public RouteCodeID As Long
    Public LoadTypeID As Long
    Public SubcontractorID As Long
    Public VehicleTypeID As Long
    Public UnitOfMeasureID As Long
End Class

Public Class TMS_CostingResult
    Public Cost As Decimal
    Public Message As String = ""
End Class

End Namespace
