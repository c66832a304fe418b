#Region " Imports "

Imports System.Data
Imports trig.windows

#End Region

''' <summary>
''' Helper functions to manage data in views
''' </summary>
''' <remarks>Functions in this class should not take care of store data in forms in "unbound" mode. Other functions may change that.</remarks>
Public Class DblViewData

    ''' <summary>
    ''' Initialise the control's values from the data record's values
    ''' </summary>
    ''' <param name="ctl">The container control</param>
    ''' <param name="rec">The data record</param>
    ''' <remarks>
    ''' The control's values are filled from the values in the given data record.
    ''' For this operation, the real field name is first searched, if not resolved then the control's name is searched in the record.
    ''' Only text fields are resolved.
    ''' All other checks are done by underlying data type
    ''' </remarks>
    Public Shared Sub InitControlsFromRecord(ByVal ctl As Control, ByVal rec As IDataRecord)

        ' Only direct children are visited here. Recursion into a child happens only when no
        ' column matched it, so the children of a filled control are never visited.
        For Each ctl2 As Control In ctl.Controls

            ' Get the column's ordinal in the data record
            Dim colname As String
            Dim ordinal As Integer
            Dim btcl As TControl = Nothing
            ' A TControl tries its data field name first. Setting ordinal to -1 sends plain
            ' controls straight to the lookup by Name.
            If TypeOf ctl2 Is TControl Then
                btcl = DirectCast(ctl2, TControl)
                colname = btcl.TDataFieldName
                ordinal = trig.TDataHelper.FindOrdinal(rec, colname)
            Else
                ordinal = -1
            End If
            If ordinal < 0 Then
                ordinal = trig.TDataHelper.FindOrdinal(rec, ctl2.Name)
            End If

            ' Put the value in the control
            If ordinal >= 0 Then
                If btcl IsNot Nothing Then
                    ' A TControl receives the raw column value. A plain control reads the
                    ' column through GetString, so that column must hold a string.
                    btcl.TValue = rec(ordinal)
                Else
                    ctl2.Text = rec.GetString(ordinal)
                End If
            Else
                ' Loop to embedded controls 
                InitControlsFromRecord(ctl2, rec)
            End If

        Next
    End Sub

End Class
