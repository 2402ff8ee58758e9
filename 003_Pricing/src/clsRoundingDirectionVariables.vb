Option Strict On
Option Explicit On

Imports DBStructure

Namespace Pricing
''' <summary>
''' Caches the record IDs of the ROUNDING_DIRECTION parameter rows (Up, Down) once, at construction,
''' so the rounding screens can compare a rule's DirectionID with them.
''' </summary>
Public Class clsRoundingDirectionVariables
    Public _lRoundingDirectionID_Up As Long = 0
    Public _lRoundingDirectionID_Down As Long = 0

    Public Sub New(ByVal typConnection As clsConnectionVars)
        Try
            _lRoundingDirectionID_Up = clsParamVar.GetID(typConnection, "ROUNDING_DIRECTION", CInt(enumRoundingDirection.Up))
            _lRoundingDirectionID_Down = clsParamVar.GetID(typConnection, "ROUNDING_DIRECTION", CInt(enumRoundingDirection.Down))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
End Class
End Namespace
