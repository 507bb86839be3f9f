' Reacts to an edit in a location row by passing other cells of the same row, chosen by the edited
' column, to edp.AfterCellUpdate along with the original sender. Parameters are typed Object, so
' every member access resolves late at run time. Columns that match no case cause no calls.
Imports EarthSoft.EDP

Partial Public Class OBSANORHandler
    Inherits EddCustomHandler

    '''****************************************************************************************************
    ''' <summary>
    ''' Refreshes the dependent cells of a location row after one of its cells has changed
    ''' </summary>
    Private Sub Location_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' The key is lowercased before matching, so a column keyed "X_Coord" still hits the
        ' "x_coord" case.
        Select Case e.Cell.Column.Key.ToLower
            ' An edit to any datum column re-runs the update for datum_start_date only.
            Case "datum_value", _
            "datum_unit", _
            "step_or_linear", _
            "datum_collection_method_code", _
            "datum_desc"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("datum_start_date"))
            ' Value and unit are re-sent as a pair, so editing elev_accuracy_unit also re-runs
            ' elev_accuracy_value, after coord_type_code and coord_identifier.
            Case "elev_accuracy_value", _
            "elev_accuracy_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("coord_type_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("coord_identifier"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("elev_accuracy_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("elev_accuracy_unit"))
            Case "horz_accuracy_value", _
            "horz_accuracy_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("coord_type_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("coord_identifier"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("horz_accuracy_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("horz_accuracy_unit"))
            ' These columns re-send only coord_type_code and coord_identifier, not the edited cell
            ' itself.
            Case "observation_date", _
            "source_scale", _
            "subcontractor_name_code", _
            "horz_datum_code", _
            "horz_collect_method_code", _
            "elev_datum_code", _
            "elev_collect_method_code", _
            "elev_collect_method_code", _
            "verification_code", _
            "reference_point", _
            "geometric_type_code", _
            "rank"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("coord_type_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("coord_identifier"))
            ' Order matters for a maintainer adding cells: coord_type_code and coord_identifier go
            ' first, then the elevation value and unit.
            Case "surf_elev", _
            "elev_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("coord_type_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("coord_identifier"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("surf_elev"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("elev_unit"))
            ' Depth edits leave coord_type_code and coord_identifier alone and re-send only the
            ' depth value and unit.
            Case "total_depth", _
            "depth_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("total_depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("depth_unit"))
            ' An edit to either coordinate re-sends both, so changing x_coord re-runs y_coord as
            ' well.
            Case "x_coord", _
            "y_coord"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("coord_type_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("coord_identifier"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("x_coord"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("y_coord"))
        End Select
    End Sub

End Class
