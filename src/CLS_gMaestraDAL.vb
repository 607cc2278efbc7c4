' Reads and updates the gMaestra book, a header table whose physical name is looked up at run time
' through CLS_MAESTRA.GetHeaderTableName, and returns its rows as CLS_gMaestraInfo lists or as raw
' DataTables. Each query method first stores the resolved name in the shared HeaderTableName
' field, then either builds SQL in a StringBuilder or fills a resource template whose placeholders
' are plain text, and runs it through SqlHelper on ConnectionString. String values such as user
' initials, UUIDs and Informacion go through EscapeSql, and the Origen list goes through
' QuoteOrigenList, before they are spliced into SQL. The two list methods also limit rows to the
' current user's assigned series and branches when those restrictions are switched on in
' dbconf_bloq. Most methods catch failures and rethrow a plain Exception that carries only the
' original message.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Text
Imports System.Data
Imports NASA.PROCNASA
Imports NASA.PROCNASA.DataAccess
Imports NASA.PROCNASA.GLOBAL
Imports NASA.PROCNASA.UTILS
Imports NASA.CONSOFT.CoreFoundation
Imports NASA.CONSOFT.CoreFoundation.eBOOK
Imports NASA.CONSOFT.CoreFoundation.eBOOK.GLOBAL
Imports NASA.CONSOFT.CoreFoundation.eBOOK.DataLayer
Imports GuardataVeltevikCore.EntityObjects

Imports System.Text.RegularExpressions

Public Class CLS_gMaestraDAL
  Inherits NASA.CONSOFT.Satelites.Guardata.Core.DataLayer.CLS_gMaestraDAL
  ''' <summary>
  ''' Logical book name. The 3_3 template methods also search for this exact text and replace it
  ''' with the physical header table name.
  ''' </summary>
  Public Const m_BookName As String = "gMaestra"
  ''' <summary>
  ''' Overwritten at the start of each query method by the lookup for BookName. An empty lookup
  ''' result makes that method skip its query and return its empty value. CancelOnSatellite uses a
  ''' local variable instead of this field.
  ''' </summary>
  Private HeaderTableName As String = String.Empty
  ''' <summary>
  ''' Default column-name set exposed through FieldName. GetGenericXML and GetXML read columns
  ''' through it, while the list methods use the FieldNames instance their caller passes in.
  ''' </summary>
  Private m_fieldName As New NASA.CONSOFT.Satelites.Guardata.Core.EntityObjects.CLS_gMaestraInfo.FieldNames

  ''' <summary>
  ''' Takes the system connection string only when it has non-whitespace text. Otherwise
  ''' ConnectionString stays Nothing until a caller assigns it, and the header lookups and queries
  ''' run with that unset value.
  ''' </summary>
  Public Sub New()
    If String.IsNullOrWhiteSpace(CONFIG.SystemConnectionString) = False Then
      Me.ConnectionString = CONFIG.SystemConnectionString
    End If
  End Sub

  Private m_ConnectionString As String
  Public Property ConnectionString() As String
    Get
      Return Me.m_ConnectionString
    End Get
    Set(ByVal value As String)
      Me.m_ConnectionString = value
    End Set
  End Property

  ''' <summary>
  ''' Overridable, and every method resolves its header table through this property. The 3_3 name
  ''' swap and the error text in CancelOnSatellite use the constant m_BookName instead, so an
  ''' override does not change those.
  ''' </summary>
  Public Overridable ReadOnly Property BookName As String
    Get
      Return m_BookName
    End Get
  End Property

  Public Overridable ReadOnly Property FieldName As NASA.CONSOFT.Satelites.Guardata.Core.EntityObjects.CLS_gMaestraInfo.FieldNames
    Get
      Return Me.m_fieldName
    End Get
  End Property

  ''' <summary>
  ''' Returns one CLS_gMaestraInfo per header row whose billing-date month equals Mes and whose year
  ''' column equals Anio, limited to the quoted Origen values and to the user's series and branch
  ''' assignments. It returns an empty list when the header table name is empty or no row matches.
  ''' CurrentSatellite = 1 selects the SAT comprobante table and column names for the UsoCFDI join.
  ''' </summary>
  Public Function GetEntityObjectsbyMesAño(ByVal Mes As Integer, ByVal Anio As Integer, ByVal IncludeXML As Boolean, _
                                           ByVal FieldName As CLS_gMaestraInfo.FieldNames, ByVal CurrentSatellite As Integer, _
                                           Optional ByVal Origen As String = "'Clientes','Proveedores','Recibos de Nómina'") As List(Of CLS_gMaestraInfo)
    Try
      ' Rebuilds the caller's list as separately quoted and escaped items before it is spliced
      ' into IN (...). Text that is not inside single quotes is dropped.
      Origen = QuoteOrigenList(Origen)
      ' The same CLS_MAESTRA instance resolves every physical table name used below, on this
      ' object's connection string.
      Dim headerDAL = New NASA.CONSOFT.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = Me.m_ConnectionString}
      Me.HeaderTableName = headerDAL.GetHeaderTableName(Me.BookName)
      Dim ComprobanteBookName As String = If(CurrentSatellite = 1, "gComprobanteSATENC", "gComprobanteENC")
      Dim ComprobanteHeaderTableName = headerDAL.GetHeaderTableName(ComprobanteBookName)
      Dim gRecibosSATHeaderTableName = headerDAL.GetHeaderTableName("gRecibosSAT")
      Dim sqlStr As New StringBuilder
      Dim filterOrigenClientes As String
      Dim filterOrigenProveedores As String
      Dim filterSerie As String

      ' Without a header table there is nothing to query, so control falls through to the empty
      ' list at the end.
      If String.IsNullOrEmpty(HeaderTableName) = False Then
        ' Client and payroll-receipt rows get one filter and supplier rows get another, so each
        ' can be narrowed by a different user restriction before they are OR-ed together.
        filterOrigenClientes = String.Format("Maestra.{0} IN ('Clientes','Recibos de Nómina')", FieldName.Origen)
        filterOrigenProveedores = String.Format("Maestra.{0} = 'Proveedores'", FieldName.Origen)

        ' Yields 1 only when the aud_userserie block is active in dbconf_bloq and the current user
        ' has at least one Aud_UserSerie row with num_doc > 0. This check runs on
        ' CONFIG.SystemConnectionString, not on ConnectionString.
        Dim strsql As String = String.Format("if exists(select cve_bloq from dbconf_bloq where des_bloq = 'aud_userserie' and Estatus = 'A') and exists(select num_doc from Aud_UserSerie where AsignadoAUsuario = '{0}' and num_doc > 0) select 1; else select 0;", EscapeSql(gUsuario.Iniciales))
        Dim usingUserSeries = CInt(SqlHelper.ExecuteScalar(strsql, CONFIG.SystemConnectionString))
        If usingUserSeries > 0 Then
          ' Once the restriction applies, client and payroll rows must have a Serie that is
          ' assigned to the user. Supplier rows are not affected.
          filterOrigenClientes += String.Format(" and Maestra.{0} in (select UserSerie.Serie from Aud_UserSerie UserSerie where UserSerie.AsignadoAusuario = '{1}' and UserSerie.num_doc > 0)", FieldName.Serie, EscapeSql(gUsuario.Iniciales))
        End If

        ' The branch restriction is checked only when the Folio column is not named FolioSAT,
        ' compared case-insensitively. For the FolioSAT naming, supplier rows are never narrowed
        ' by branch.
        If String.Compare(FieldName.Folio, "FolioSAT", True) <> 0 Then
          strsql = String.Format("if exists(select cve_bloq from dbconf_bloq where des_bloq = 'aud_usersucursal' and Estatus = 'A') and exists(select num_doc from Aud_UserSucursal where AsignadoAUsuario = '{0}' and num_doc > 0) select 1; else select 0;", EscapeSql(gUsuario.Iniciales))
          Dim usingUserSucursal = CInt(SqlHelper.ExecuteScalar(strsql, CONFIG.SystemConnectionString))
          If usingUserSucursal > 0 Then
            ' Supplier rows must then have a Sucursal that is assigned to the user in
            ' Aud_UserSucursal.
            filterOrigenProveedores += String.Format(" and Maestra.{0} in (select UserSucursal.Sucursal from Aud_UserSucursal UserSucursal where UserSucursal.AsignadoAusuario = '{1}' and UserSucursal.num_doc > 0)", FieldName.Sucursal, EscapeSql(gUsuario.Iniciales))
          End If
        End If

        ' With both restrictions active this becomes AND ((Origen = 'Proveedores' and Sucursal in
        ' user's branches) or (Origen IN ('Clientes','Recibos de Nómina') and Serie in user's
        ' series)). A row whose Origen is in neither group is always excluded, even if the
        ' caller's Origen list names it.
        filterSerie = String.Format(" AND (({0}) or ({1}))", filterOrigenProveedores, filterOrigenClientes)

        With sqlStr
          .AppendLine(String.Format("SELECT Maestra.{0}, ", FieldName.ID))
          .AppendLine(String.Format("Maestra.{0}, Maestra.{1}, Maestra.{2}, ", FieldName.AgrupacionId, FieldName.Año, FieldName.Cancelado))
          .AppendLine(String.Format("Maestra.{0}, Maestra.{1}, Maestra.{2}, ", FieldName.CanceladoContabilizado, FieldName.ClaveNomina, FieldName.FechaFacturacion))
          .AppendLine(String.Format("Maestra.{0}, Maestra.{1}, Maestra.{2}, ", FieldName.FechaGeneracionPoliza, FieldName.FechaPago, FieldName.FechaTimbrado))
          .AppendLine(String.Format("Maestra.{0}, Maestra.{1}, Maestra.{2}, ", FieldName.Folio, FieldName.IdPDF, FieldName.Informacion))
          .AppendLine(String.Format("Maestra.{0}, Maestra.{1}, Maestra.{2}, ", FieldName.IsValid, FieldName.Iva, FieldName.Mes))
          .AppendLine(String.Format("Maestra.{0}, Maestra.{1}, Maestra.{2}, ", FieldName.Moneda, FieldName.Origen, FieldName.PeriodicidadPago))
          .AppendLine(String.Format("Maestra.{0}, Maestra.{1}, Maestra.{2}, ", FieldName.PolizaGenerada, FieldName.RazonSocialEmisor, FieldName.RazonSocialReceptor))
          .AppendLine(String.Format("Maestra.{0}, Maestra.{1}, Maestra.{2}, ", FieldName.RFCEmisor, FieldName.RFCReceptor, FieldName.Serie))
          ' TipoComprobante is lowered but keeps its own column name as an alias, so
          ' GetEntityObjects still finds it under FieldName.TipoComprobante.
          .AppendLine(String.Format("Maestra.{0}, LOWER(Maestra.{1}) AS {1}, Maestra.{2}, ", FieldName.Subtotal, FieldName.TipoComprobante, FieldName.TipoDeCambio))
          .AppendLine(String.Format("Maestra.{0}, Maestra.{1}, Maestra.{2}, ", FieldName.TipoNomina, FieldName.Total, FieldName.uuid))
          .AppendLine(String.Format("Maestra.{0}, Maestra.{1}, Maestra.{2}, ", FieldName.AcuseCancelado, FieldName.Descuento, FieldName.ISHPorcentaje))
          .AppendLine(String.Format("Maestra.{0}, Maestra.{1}, Maestra.{2}, ", FieldName.ISHImporte, FieldName.VersionCFDI, FieldName.FormaDePago))
          .AppendLine(String.Format("Maestra.{0}, Maestra.{1}, ", FieldName.MetodoDePago, FieldName.MontoPago))
          ' The XML column is large, so it is selected only on request. GetEntityObjects checks
          ' for the column before reading it, so either shape of result maps.
          If IncludeXML = True Then
            .AppendLine(String.Format("{0}, ", FieldName.XML))
          End If
          ' CurrentSatellite = 1 switches both the UsoCFDI column and the foreign key to their
          ' SAT-named forms. These must match the comprobante table chosen earlier.
          Dim gComprobanteUsoCFDI As String = If(CurrentSatellite = 1, "ReceptorUsoCFDISAT", "ReceptorUsoCFDI")
          Dim gComprobanteKeyGMaestra As String = If(CurrentSatellite = 1, "IdgMaestraSAT", "IdgMaestra")
          .AppendLine(String.Format("C.{0} AS UsoCFDI ", gComprobanteUsoCFDI))
          .AppendLine(String.Format(" FROM {0} Maestra ", Me.HeaderTableName))
          ' A left join keeps header rows that have no comprobante, and for those rows UsoCFDI
          ' comes back NULL and is left unset. A header whose NUM_DOC matches several comprobante
          ' rows appears once per match.
          .AppendLine(String.Format(" LEFT OUTER JOIN {0} C ON C.{1} = Maestra.NUM_DOC ", ComprobanteHeaderTableName, gComprobanteKeyGMaestra))
          ' Month and year are compared as quoted literals. For example, Mes = 3 gives
          ' MONTH(Maestra.<FechaFacturacion>) = '3', which SQL Server converts for the integer
          ' comparison. Rows with ID 0 or less are excluded.
          .AppendLine(String.Format(" WHERE (Maestra.{0} > 0) AND (Maestra.{4} = '{2}') AND (MONTH(Maestra.{3}) = '{1}') ", FieldName.ID, Mes, Anio, FieldName.FechaFacturacion, FieldName.Año))
          .AppendLine(String.Format(" AND (Maestra.{0} IN ({1})) {2} ", FieldName.Origen, Origen, filterSerie))
        End With

        ' Passes 900 as the third SqlHelper argument, which the 3_3 template methods leave out.
        Dim dtResult = SqlHelper.ExecuteDatatable(sqlStr.ToString, Me.ConnectionString, 900)
        If dtResult IsNot Nothing Then
          ' A table with zero rows falls through to the shared empty-list return, so callers never
          ' get Nothing from this method.
          If dtResult.Rows.Count > 0 Then
            Dim lista As New List(Of CLS_gMaestraInfo)
            For Each row As DataRow In dtResult.Rows
              lista.Add(GetEntityObjects(row, FieldName))
            Next
            Return lista
          End If
        End If
      End If

    Catch ex As Exception
      ' Only the message survives. Callers see a plain Exception without the original type or
      ' stack trace.
      Throw New Exception(ex.Message)
    End Try
    Return New List(Of CLS_gMaestraInfo)
  End Function

  ''' <summary>
  ''' Same query, filters and mapping as GetEntityObjectsbyMesAño, but billing-date months from
  ''' MesInicial through MesFinal are included on both ends. For example, 1 and 3 cover January to
  ''' March. If MesInicial is greater than MesFinal, no row can match and an empty list is returned.
  ''' </summary>
  Public Function GetEntityObjectsbyRangeMonths(ByVal MesInicial As Integer, ByVal MesFinal As Integer, ByVal Anio As Integer, ByVal IncludeXML As Boolean, _
                                                ByVal FieldName As CLS_gMaestraInfo.FieldNames, ByVal CurrentSatellite As Integer, _
                                                Optional ByVal Origen As String = "'Clientes','Proveedores','Recibos de Nómina'") As List(Of CLS_gMaestraInfo)
    Try
      ' Same quoting of the Origen list as in the single-month method.
      Origen = QuoteOrigenList(Origen)
      Dim headerDAL = New NASA.CONSOFT.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = Me.m_ConnectionString}
      Me.HeaderTableName = headerDAL.GetHeaderTableName(Me.BookName)
      Dim ComprobanteBookName As String = If(CurrentSatellite = 1, "gComprobanteSATENC", "gComprobanteENC")
      Dim ComprobanteHeaderTableName = headerDAL.GetHeaderTableName(ComprobanteBookName)
      Dim gRecibosSATHeaderTableName = headerDAL.GetHeaderTableName("gRecibosSAT")

      Dim sqlStr As New StringBuilder

      Dim filterOrigenClientes As String
      Dim filterOrigenProveedores As String
      Dim filterSerie As String

      If String.IsNullOrEmpty(HeaderTableName) = False Then
        filterOrigenClientes = String.Format("Maestra.{0} IN ('Clientes','Recibos de Nómina')", FieldName.Origen)
        filterOrigenProveedores = String.Format("Maestra.{0} = 'Proveedores'", FieldName.Origen)

        Dim strsql As String = String.Format("if exists(select cve_bloq from dbconf_bloq where des_bloq = 'aud_userserie' and Estatus = 'A') and exists(select num_doc from Aud_UserSerie where AsignadoAUsuario = '{0}' and num_doc > 0) select 1; else select 0;", EscapeSql(gUsuario.Iniciales))
        Dim usingUserSeries = CInt(SqlHelper.ExecuteScalar(strsql, CONFIG.SystemConnectionString))
        ' Same series restriction as the single-month query, using the same system-connection
        ' check.
        If usingUserSeries > 0 Then
          filterOrigenClientes += String.Format(" and Maestra.{0} in (select UserSerie.Serie from Aud_UserSerie UserSerie where UserSerie.AsignadoAusuario = '{1}' and UserSerie.num_doc > 0)", FieldName.Serie, EscapeSql(gUsuario.Iniciales))
        End If

        ' As above, the branch restriction is skipped when the Folio column is named FolioSAT.
        If String.Compare(FieldName.Folio, "FolioSAT", True) <> 0 Then
          strsql = String.Format("if exists(select cve_bloq from dbconf_bloq where des_bloq = 'aud_usersucursal' and Estatus = 'A') and exists(select num_doc from Aud_UserSucursal where AsignadoAUsuario = '{0}' and num_doc > 0) select 1; else select 0;", EscapeSql(gUsuario.Iniciales))
          Dim usingUserSucursal = CInt(SqlHelper.ExecuteScalar(strsql, CONFIG.SystemConnectionString))
          If usingUserSucursal > 0 Then
            filterOrigenProveedores += String.Format(" and Maestra.{0} in (select UserSucursal.Sucursal from Aud_UserSucursal UserSucursal where UserSucursal.AsignadoAusuario = '{1}' and UserSucursal.num_doc > 0)", FieldName.Sucursal, EscapeSql(gUsuario.Iniciales))
          End If
        End If

        filterSerie = String.Format(" AND (({0}) or ({1}))", filterOrigenProveedores, filterOrigenClientes)

        With sqlStr
          .AppendLine(String.Format("SELECT Maestra.{0}, ", FieldName.ID))
          .AppendLine(String.Format("Maestra.{0}, Maestra.{1}, Maestra.{2}, ", FieldName.AgrupacionId, FieldName.Año, FieldName.Cancelado))
          .AppendLine(String.Format("Maestra.{0}, Maestra.{1}, Maestra.{2}, ", FieldName.CanceladoContabilizado, FieldName.ClaveNomina, FieldName.FechaFacturacion))
          .AppendLine(String.Format("Maestra.{0}, Maestra.{1}, Maestra.{2}, ", FieldName.FechaGeneracionPoliza, FieldName.FechaPago, FieldName.FechaTimbrado))
          .AppendLine(String.Format("Maestra.{0}, Maestra.{1}, Maestra.{2}, ", FieldName.Folio, FieldName.IdPDF, FieldName.Informacion))
          .AppendLine(String.Format("Maestra.{0}, Maestra.{1}, Maestra.{2}, ", FieldName.IsValid, FieldName.Iva, FieldName.Mes))
          .AppendLine(String.Format("Maestra.{0}, Maestra.{1}, Maestra.{2}, ", FieldName.Moneda, FieldName.Origen, FieldName.PeriodicidadPago))
          .AppendLine(String.Format("Maestra.{0}, Maestra.{1}, Maestra.{2}, ", FieldName.PolizaGenerada, FieldName.RazonSocialEmisor, FieldName.RazonSocialReceptor))
          .AppendLine(String.Format("Maestra.{0}, Maestra.{1}, Maestra.{2}, ", FieldName.RFCEmisor, FieldName.RFCReceptor, FieldName.Serie))
          .AppendLine(String.Format("Maestra.{0}, LOWER(Maestra.{1}) AS {1}, Maestra.{2}, ", FieldName.Subtotal, FieldName.TipoComprobante, FieldName.TipoDeCambio))
          .AppendLine(String.Format("Maestra.{0}, Maestra.{1}, Maestra.{2}, ", FieldName.TipoNomina, FieldName.Total, FieldName.uuid))
          .AppendLine(String.Format("Maestra.{0}, Maestra.{1}, Maestra.{2}, ", FieldName.AcuseCancelado, FieldName.Descuento, FieldName.ISHPorcentaje))
          .AppendLine(String.Format("Maestra.{0}, Maestra.{1}, Maestra.{2}, ", FieldName.ISHImporte, FieldName.VersionCFDI, FieldName.FormaDePago))
          .AppendLine(String.Format("Maestra.{0}, Maestra.{1}, ", FieldName.MetodoDePago, FieldName.MontoPago))
          If IncludeXML = True Then
            .AppendLine(String.Format("{0}, ", FieldName.XML))
          End If
          Dim gComprobanteUsoCFDI As String = If(CurrentSatellite = 1, "ReceptorUsoCFDISAT", "ReceptorUsoCFDI")
          Dim gComprobanteKeyGMaestra As String = If(CurrentSatellite = 1, "IdgMaestraSAT", "IdgMaestra")
          .AppendLine(String.Format("C.{0} AS UsoCFDI ", gComprobanteUsoCFDI))
          .AppendLine(String.Format(" FROM {0} Maestra ", Me.HeaderTableName))
          .AppendLine(String.Format(" LEFT OUTER JOIN {0} C ON C.{1} = Maestra.NUM_DOC ", ComprobanteHeaderTableName, gComprobanteKeyGMaestra))
          ' Both month bounds are inclusive. Unlike the single-month query, the year column is
          ' written here without the Maestra alias.
          .AppendLine(String.Format(" WHERE (Maestra.{0} > 0) AND ({5} = '{3}') AND (MONTH(Maestra.{4}) >= '{1}') AND (MONTH(Maestra.{4}) <= '{2}') ", FieldName.ID, MesInicial, MesFinal, Anio, FieldName.FechaFacturacion, FieldName.Año))
          .AppendLine(String.Format(" AND (Maestra.{0} IN ({1})) {2} ", FieldName.Origen, Origen, filterSerie))
        End With

        ' Empty results and a missing header table both end in an empty list, never Nothing.
        Dim dtResult = SqlHelper.ExecuteDatatable(sqlStr.ToString, Me.ConnectionString, 900)
        If dtResult IsNot Nothing Then
          If dtResult.Rows.Count > 0 Then
            Dim lista As New List(Of CLS_gMaestraInfo)
            For Each row As DataRow In dtResult.Rows
              lista.Add(GetEntityObjects(row, FieldName))
            Next
            Return lista
          End If
        End If
      End If

    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return New List(Of CLS_gMaestraInfo)
  End Function

  ''' <summary>
  ''' Copies one result row into a new CLS_gMaestraInfo, converting each column with CDate, CStr,
  ''' CInt, CDbl, CBool or CDec. A NULL leaves the property at its default. Columns read without a
  ''' Columns.Contains check must be present in the row's table, or the indexer throws and the error
  ''' is rethrown with only its message. Columns that are guarded are optional, so the same mapper
  ''' serves both the queries in this class and other result shapes.
  ''' </summary>
  Public Function GetEntityObjects(ByVal Row As System.Data.DataRow, ByVal fieldName As CLS_gMaestraInfo.FieldNames) As CLS_gMaestraInfo
    Try
      Dim obj As New CLS_gMaestraInfo
      With obj
        If IsDBNull(Row(fieldName.FechaTimbrado)) = False Then .FechaTimbrado = CDate(Row(fieldName.FechaTimbrado))
        If IsDBNull(Row(fieldName.Folio)) = False Then .Folio = CStr(Row(fieldName.Folio))
        If IsDBNull(Row(fieldName.ID)) = False Then .ID = CInt(Row(fieldName.ID))
        If IsDBNull(Row(fieldName.Iva)) = False Then .Iva = CDbl(Row(fieldName.Iva))
        If IsDBNull(Row(fieldName.Origen)) = False Then .Origen = CStr(Row(fieldName.Origen))
        If IsDBNull(Row(fieldName.RazonSocialEmisor)) = False Then .RazonSocialEmisor = CStr(Row(fieldName.RazonSocialEmisor))
        If IsDBNull(Row(fieldName.RazonSocialReceptor)) = False Then .RazonSocialReceptor = CStr(Row(fieldName.RazonSocialReceptor))
        If IsDBNull(Row(fieldName.RFCEmisor)) = False Then .RFCEmisor = CStr(Row(fieldName.RFCEmisor))
        If IsDBNull(Row(fieldName.RFCReceptor)) = False Then .RFCReceptor = CStr(Row(fieldName.RFCReceptor))
        If IsDBNull(Row(fieldName.Serie)) = False Then .Serie = CStr(Row(fieldName.Serie))
        If IsDBNull(Row(fieldName.Subtotal)) = False Then .Subtotal = CDbl(Row(fieldName.Subtotal))
        If IsDBNull(Row(fieldName.Total)) = False Then .Total = CDbl(Row(fieldName.Total))
        If IsDBNull(Row(fieldName.uuid)) = False Then .uuid = CStr(Row(fieldName.uuid))
        ' XML is present only when IncludeXML was True, so it is guarded here.
        If Row.Table.Columns.Contains(fieldName.XML) Then
          If IsDBNull(Row(fieldName.XML)) = False Then .XML = CStr(Row(fieldName.XML))
        End If
        If IsDBNull(Row(fieldName.IdPDF)) = False Then .IdPDF = CInt(Row(fieldName.IdPDF))
        ' The list queries have already lowered this value in SQL, so objects built from them hold
        ' the lower-case form.
        If IsDBNull(Row(fieldName.TipoComprobante)) = False Then .TipoComprobante = CStr(Row(fieldName.TipoComprobante))
        If IsDBNull(Row(fieldName.AgrupacionId)) = False Then .AgrupacionId = CInt(Row(fieldName.AgrupacionId))
        If IsDBNull(Row(fieldName.Año)) = False Then .Año = CInt(Row(fieldName.Año))
        ' Mes is stored as text even though the month filter compares it numerically.
        If IsDBNull(Row(fieldName.Mes)) = False Then .Mes = CStr(Row(fieldName.Mes))
        If IsDBNull(Row(fieldName.Cancelado)) = False Then .Cancelado = CBool(Row(fieldName.Cancelado))
        If IsDBNull(Row(fieldName.Moneda)) = False Then .Moneda = CStr(Row(fieldName.Moneda))
        If IsDBNull(Row(fieldName.TipoDeCambio)) = False Then .TipoDeCambio = CDbl(Row(fieldName.TipoDeCambio))
        If IsDBNull(Row(fieldName.Informacion)) = False Then .Informacion = CStr(Row(fieldName.Informacion))
        If IsDBNull(Row(fieldName.IsValid)) = False Then .IsValid = CBool(Row(fieldName.IsValid))
        If IsDBNull(Row(fieldName.ClaveNomina)) = False Then .ClaveNomina = CStr(Row(fieldName.ClaveNomina))
        If IsDBNull(Row(fieldName.TipoNomina)) = False Then .TipoNomina = CStr(Row(fieldName.TipoNomina))
        If IsDBNull(Row(fieldName.PeriodicidadPago)) = False Then .PeriodicidadPago = CStr(Row(fieldName.PeriodicidadPago))
        If IsDBNull(Row(fieldName.FechaPago)) = False Then .FechaPago = CDate(Row(fieldName.FechaPago))
        If IsDBNull(Row(fieldName.PolizaGenerada)) = False Then .PolizaGenerada = CBool(Row(fieldName.PolizaGenerada))
        If IsDBNull(Row(fieldName.FechaGeneracionPoliza)) = False Then .FechaGeneracionPoliza = CDate(Row(fieldName.FechaGeneracionPoliza))
        If IsDBNull(Row(fieldName.FechaFacturacion)) = False Then .FechaFacturacion = CDate(Row(fieldName.FechaFacturacion))
        If IsDBNull(Row(fieldName.CanceladoContabilizado)) = False Then .CanceladoContabilizado = CBool(Row(fieldName.CanceladoContabilizado))
        If IsDBNull(Row(fieldName.ISHPorcentaje)) = False Then .ISHPorcentaje = CDbl(Row(fieldName.ISHPorcentaje))
        If IsDBNull(Row(fieldName.ISHImporte)) = False Then .ISHImporte = CDbl(Row(fieldName.ISHImporte))
        If IsDBNull(Row(fieldName.VersionCFDI)) = False Then .VersionCFDI = CStr(Row(fieldName.VersionCFDI))
        If IsDBNull(Row(fieldName.FormaDePago)) = False Then .FormaDePago = CStr(Row(fieldName.FormaDePago))
        If IsDBNull(Row(fieldName.MetodoDePago)) = False Then .MetodoDePago = CStr(Row(fieldName.MetodoDePago))
        ' MontoPago is converted with CDec, while the other amounts use CDbl.
        If Row.Table.Columns.Contains(fieldName.MontoPago) Then
          If IsDBNull(Row(fieldName.MontoPago)) = False Then .MontoPago = CDec(Row(fieldName.MontoPago))
        End If
        ' The SAT status and date columns are not selected by the queries in this class, so these
        ' properties stay unset for their results. FechaIniSAT and FechaUltSAT are kept as
        ' strings.
        If Row.Table.Columns.Contains(fieldName.EstatusSAT) Then
          If (IsDBNull(Row(fieldName.EstatusSAT)) = False) Then .EstatusSAT = CStr(Row(fieldName.EstatusSAT))
        End If
        If Row.Table.Columns.Contains(fieldName.FechaIniSAT) Then
          If (IsDBNull(Row(fieldName.FechaIniSAT)) = False) Then .FechaIniSAT = CStr(Row(fieldName.FechaIniSAT))
        End If
        If Row.Table.Columns.Contains(fieldName.FechaUltSAT) Then
          If (IsDBNull(Row(fieldName.FechaUltSAT)) = False) Then .FechaUltSAT = CStr(Row(fieldName.FechaUltSAT))
        End If
        ' Addenda is looked up by a literal column name rather than through FieldNames.
        If Row.Table.Columns.Contains("Addenda") Then
          If (IsDBNull(Row("Addenda")) = False) Then .Addenda = CBool(Row("Addenda"))
        End If
        If Row.Table.Columns.Contains(fieldName.FechaCancelacion) Then
          If (IsDBNull(Row(fieldName.FechaCancelacion)) = False) Then .FechaCancelacion = CDate(Row(fieldName.FechaCancelacion))
        End If
        If Row.Table.Columns.Contains(fieldName.FechaCambioEstatus) Then
          If (IsDBNull(Row(fieldName.FechaCambioEstatus)) = False) Then .FechaCambioEstatus = CDate(Row(fieldName.FechaCambioEstatus))
        End If
        If Row.Table.Columns.Contains(fieldName.LugarExpedicion) Then
          If (IsDBNull(Row(fieldName.LugarExpedicion)) = False) Then .LugarExpedicion = CStr(Row(fieldName.LugarExpedicion))
        End If
        If Row.Table.Columns.Contains(fieldName.Descuento) Then
          If (IsDBNull(Row(fieldName.Descuento)) = False) Then .Descuento = CDbl(Row(fieldName.Descuento))
        End If
        If Row.Table.Columns.Contains(fieldName.DeduccionImporteSAT) Then
          If (IsDBNull(Row(fieldName.DeduccionImporteSAT)) = False) Then .DeduccionImporteSAT = CDbl(Row(fieldName.DeduccionImporteSAT))
        End If
        If Row.Table.Columns.Contains(fieldName.Observaciones1) Then
          If (IsDBNull(Row(fieldName.Observaciones1)) = False) Then .Observaciones1 = CStr(Row(fieldName.Observaciones1))
        End If
        If Row.Table.Columns.Contains(fieldName.Observaciones2) Then
          If (IsDBNull(Row(fieldName.Observaciones2)) = False) Then .Observaciones2 = CStr(Row(fieldName.Observaciones2))
        End If
        If Row.Table.Columns.Contains(fieldName.Observaciones3) Then
          If (IsDBNull(Row(fieldName.Observaciones3)) = False) Then .Observaciones3 = CStr(Row(fieldName.Observaciones3))
        End If
        If Row.Table.Columns.Contains(fieldName.Observaciones4) Then
          If (IsDBNull(Row(fieldName.Observaciones4)) = False) Then .Observaciones4 = CStr(Row(fieldName.Observaciones4))
        End If
        If Row.Table.Columns.Contains(fieldName.Observaciones5) Then
          If (IsDBNull(Row(fieldName.Observaciones5)) = False) Then .Observaciones5 = CStr(Row(fieldName.Observaciones5))
        End If
        If Row.Table.Columns.Contains(fieldName.numOrden) Then
          If (IsDBNull(Row(fieldName.numOrden)) = False) Then .numOrden = CStr(Row(fieldName.numOrden))
        End If
        ' UsoCFDI is filled from the alias produced by the comprobante join in the list queries.
        If Row.Table.Columns.Contains(fieldName.UsoCFDI) Then
          If (IsDBNull(Row(fieldName.UsoCFDI)) = False) Then .UsoCFDI = CStr(Row(fieldName.UsoCFDI))
        End If
      End With
      Return obj
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
  End Function

  ''' <summary>
  ''' Runs the summarized tax template for an inclusive month range. Only the placeholders are
  ''' replaced, and table names inside the template are not mapped. It returns Nothing when there
  ''' are no rows or no header table, never an empty table.
  ''' </summary>
  Public Function GetFacturasAndImpuestosbyMesAñoSumByRangeMonths(ByVal MesInicial As Integer, ByVal MesFinal As Integer, ByVal Anio As Integer, Optional ByVal Origen As String = "'Clientes','Proveedores','Recibos de Nómina'") As DataTable
    Try
      ' The quoted list replaces ORIGENPARAM, so the template is expected to place that token
      ' inside an IN (...) clause.
      Origen = QuoteOrigenList(Origen)
      Dim headerDAL = New NASA.CONSOFT.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = Me.m_ConnectionString}
      Me.HeaderTableName = headerDAL.GetHeaderTableName(Me.BookName)

      If String.IsNullOrEmpty(HeaderTableName) = False Then
        ' Each placeholder is a plain text token. String.Replace is case-sensitive and replaces
        ' every occurrence, including inside longer words.
        Dim Query = My.Resources.aud_query_ValorImpSumarizadoxRangoMes
        Query = Query.Replace("MESINICIALPARAM", CStr(MesInicial))
        Query = Query.Replace("MESFINALPARAM", CStr(MesFinal))
        Query = Query.Replace("ANIOPARAM", CStr(Anio))
        Query = Query.Replace("ORIGENPARAM", Origen)
        Dim dtResult = SqlHelper.ExecuteDatatable(Query, Me.ConnectionString, 900)
        If dtResult IsNot Nothing Then
          If dtResult.Rows.Count > 0 Then
            Return dtResult
          End If
        End If
      End If
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Uses the 3_3 summarized template for an inclusive month range. After the placeholders are
  ''' filled, every occurrence of the text gMaestra, gRetenciones and gTraslados is replaced with
  ''' the physical table names. It returns Nothing when there is no header table or no row.
  ''' </summary>
  Public Function GetFacturasAndImpuestosbyMesAñoSumByRangeMonths3_3(ByVal MesInicial As Integer, ByVal MesFinal As Integer, ByVal Anio As Integer, Optional ByVal Origen As String = "'Clientes','Proveedores','Recibos de Nómina'") As DataTable
    Try
      Origen = QuoteOrigenList(Origen)
      Dim headerDAL = New NASA.CONSOFT.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = Me.m_ConnectionString}
      Me.HeaderTableName = headerDAL.GetHeaderTableName(Me.BookName)
      ' The retention and transfer table names are looked up even when the header lookup comes
      ' back empty. In that case they are simply unused.
      Dim gRetencionesHeaderTableName = headerDAL.GetHeaderTableName("gRetenciones")
      Dim gTrasladosHeaderTableName = headerDAL.GetHeaderTableName("gTraslados")
      If String.IsNullOrEmpty(HeaderTableName) = False Then
        Dim Query = My.Resources.g_query_ValorImpSumarizadoxRangoMes
        Query = Query.Replace("MESINICIALPARAM", CStr(MesInicial))
        Query = Query.Replace("MESFINALPARAM", CStr(MesFinal))
        Query = Query.Replace("ANIOPARAM", CStr(Anio))
        Query = Query.Replace("ORIGENPARAM", Origen)
        ' The name mapping runs after ORIGENPARAM is filled, so an Origen item containing
        ' gMaestra, gRetenciones or gTraslados is rewritten as well.
        Query = Query.Replace(m_BookName, HeaderTableName)
        Query = Query.Replace("gRetenciones", gRetencionesHeaderTableName)
        Query = Query.Replace("gTraslados", gTrasladosHeaderTableName)
        ' Called without the 900 argument that the non-3_3 methods pass to SqlHelper.
        Dim dtResult = SqlHelper.ExecuteDatatable(Query, Me.ConnectionString)

        If dtResult IsNot Nothing Then
          If dtResult.Rows.Count > 0 Then
            Return dtResult
          End If
        End If
      End If
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Detail tax template over an inclusive month range. It returns Nothing when there are no rows
  ''' or no header table.
  ''' </summary>
  Public Function GetFacturasAndImpuestosbyRangeMesAño(ByVal MesInicial As Integer, ByVal MesFinal As Integer, ByVal Anio As Integer, Optional ByVal Origen As String = "'Clientes','Proveedores','Recibos de Nómina'") As DataTable
    Try
      Origen = QuoteOrigenList(Origen)
      Dim headerDAL = New NASA.CONSOFT.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = Me.m_ConnectionString}
      Me.HeaderTableName = headerDAL.GetHeaderTableName(Me.BookName)

      If String.IsNullOrEmpty(HeaderTableName) = False Then
        ' Only the month, year and Origen tokens are substituted. Table names in this template are
        ' used exactly as written in the resource.
        Dim Query = My.Resources.aud_query_valorimpuestosxRangoMes
        Query = Query.Replace("MESINICIALPARAM", CStr(MesInicial))
        Query = Query.Replace("MESFINALPARAM", CStr(MesFinal))
        Query = Query.Replace("ANIOPARAM", CStr(Anio))
        Query = Query.Replace("ORIGENPARAM", Origen)
        Dim dtResult = SqlHelper.ExecuteDatatable(Query, Me.ConnectionString, 900)
        If dtResult IsNot Nothing Then
          If dtResult.Rows.Count > 0 Then
            Return dtResult
          End If
        End If
      End If
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' The 3_3 detail template for an inclusive month range, with the same placeholder filling and
  ''' book-to-table name swap as the summarized 3_3 method. It returns Nothing for no header table
  ''' or no rows.
  ''' </summary>
  Public Function GetFacturasAndImpuestosbyRangeMesAño3_3(ByVal MesInicial As Integer, ByVal MesFinal As Integer, ByVal Anio As Integer, Optional ByVal Origen As String = "'Clientes','Proveedores','Recibos de Nómina'") As DataTable
    Try
      Origen = QuoteOrigenList(Origen)
      Dim headerDAL = New NASA.CONSOFT.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = Me.m_ConnectionString}
      Me.HeaderTableName = headerDAL.GetHeaderTableName(Me.BookName)
      Dim gRetencionesHeaderTableName = headerDAL.GetHeaderTableName("gRetenciones")
      Dim gTrasladosHeaderTableName = headerDAL.GetHeaderTableName("gTraslados")
      If String.IsNullOrEmpty(HeaderTableName) = False Then
        Dim Query = My.Resources.g_query_valorimpuestosxRangoMes
        Query = Query.Replace("MESINICIALPARAM", CStr(MesInicial))
        Query = Query.Replace("MESFINALPARAM", CStr(MesFinal))
        Query = Query.Replace("ANIOPARAM", CStr(Anio))
        Query = Query.Replace("ORIGENPARAM", Origen)
        ' The order matters: parameters are filled first, then gMaestra, then gRetenciones and
        ' gTraslados.
        Query = Query.Replace(m_BookName, HeaderTableName)
        Query = Query.Replace("gRetenciones", gRetencionesHeaderTableName)
        Query = Query.Replace("gTraslados", gTrasladosHeaderTableName)
        Dim dtResult = SqlHelper.ExecuteDatatable(Query, Me.ConnectionString)
        If dtResult IsNot Nothing Then
          If dtResult.Rows.Count > 0 Then
            Return dtResult
          End If
        End If
      End If
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Runs the summarized template for a single month, filling MESPARAM instead of the range tokens.
  ''' Table names are not mapped. It returns Nothing, not an empty table, when there are no rows or
  ''' no header table.
  ''' </summary>
  Public Function GetFacturasAndImpuestosbyMesAñoSum(ByVal Mes As Integer, ByVal Anio As Integer, Optional ByVal Origen As String = "'Clientes','Proveedores','Recibos de Nómina'") As DataTable
    Try
      Origen = QuoteOrigenList(Origen)
      Dim headerDAL = New NASA.CONSOFT.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = Me.m_ConnectionString}
      Me.HeaderTableName = headerDAL.GetHeaderTableName(Me.BookName)

      If String.IsNullOrEmpty(HeaderTableName) = False Then
        Dim Query = My.Resources.aud_query_ValorImpSumarizado
        ' MESPARAM is a different token from MESINICIALPARAM, so a template written for one
        ' parameter set is not filled by the other method.
        Query = Query.Replace("MESPARAM", CStr(Mes))
        Query = Query.Replace("ANIOPARAM", CStr(Anio))
        Query = Query.Replace("ORIGENPARAM", Origen)
        Dim dtResult = SqlHelper.ExecuteDatatable(Query, Me.ConnectionString, 900)
        If dtResult IsNot Nothing Then
          If dtResult.Rows.Count > 0 Then
            Return dtResult
          End If
        End If
      End If
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Single-month 3_3 summarized template. It fills MESPARAM, ANIOPARAM and ORIGENPARAM, then swaps
  ''' the gMaestra, gRetenciones and gTraslados text for their physical table names. It returns
  ''' Nothing for no header table or no rows.
  ''' </summary>
  Public Function GetFacturasAndImpuestosbyMesAñoSum3_3(ByVal Mes As Integer, ByVal Anio As Integer, Optional ByVal Origen As String = "'Clientes','Proveedores','Recibos de Nómina'") As DataTable
    Try
      Origen = QuoteOrigenList(Origen)
      Dim headerDAL = New NASA.CONSOFT.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = Me.m_ConnectionString}
      Me.HeaderTableName = headerDAL.GetHeaderTableName(Me.BookName)
      Dim gRetencionesHeaderTableName = headerDAL.GetHeaderTableName("gRetenciones")
      Dim gTrasladosHeaderTableName = headerDAL.GetHeaderTableName("gTraslados")
      If String.IsNullOrEmpty(HeaderTableName) = False Then
        Dim Query = My.Resources.g_query_ValorImpSumarizado
        Query = Query.Replace("MESPARAM", CStr(Mes))
        Query = Query.Replace("ANIOPARAM", CStr(Anio))
        Query = Query.Replace("ORIGENPARAM", Origen)
        ' Runs after the parameters are filled, so any parameter text containing the book names is
        ' swapped too.
        Query = Query.Replace(m_BookName, HeaderTableName)
        Query = Query.Replace("gRetenciones", gRetencionesHeaderTableName)
        Query = Query.Replace("gTraslados", gTrasladosHeaderTableName)
        Dim dtResult = SqlHelper.ExecuteDatatable(Query, Me.ConnectionString)
        If dtResult IsNot Nothing Then
          If dtResult.Rows.Count > 0 Then
            Return dtResult
          End If
        End If
      End If
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Single-month detail template, with only its parameter tokens filled and its table names left
  ''' as written. It returns Nothing when the header table is missing or the result is empty.
  ''' </summary>
  Public Function GetFacturasAndImpuestosbyMesAño(ByVal Mes As Integer, ByVal Anio As Integer, Optional ByVal Origen As String = "'Clientes','Proveedores','Recibos de Nómina'") As DataTable
    Try
      Origen = QuoteOrigenList(Origen)
      Dim headerDAL = New NASA.CONSOFT.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = Me.m_ConnectionString}
      Me.HeaderTableName = headerDAL.GetHeaderTableName(Me.BookName)

      If String.IsNullOrEmpty(HeaderTableName) = False Then
        Dim Query = My.Resources.aud_query_valorimpuestos
        Query = Query.Replace("MESPARAM", CStr(Mes))
        Query = Query.Replace("ANIOPARAM", CStr(Anio))
        Query = Query.Replace("ORIGENPARAM", Origen)
        Dim dtResult = SqlHelper.ExecuteDatatable(Query, Me.ConnectionString, 900)
        If dtResult IsNot Nothing Then
          If dtResult.Rows.Count > 0 Then
            Return dtResult
          End If
        End If
      End If
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Single-month 3_3 detail template. It fills the parameters and maps the three book names to
  ''' physical tables before running. It returns Nothing for no header table or no rows.
  ''' </summary>
  Public Function GetFacturasAndImpuestosbyMesAño3_3(ByVal Mes As Integer, ByVal Anio As Integer, Optional ByVal Origen As String = "'Clientes','Proveedores','Recibos de Nómina'") As DataTable
    Try
      Origen = QuoteOrigenList(Origen)
      Dim headerDAL = New NASA.CONSOFT.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = Me.m_ConnectionString}
      Me.HeaderTableName = headerDAL.GetHeaderTableName(Me.BookName)
      Dim gRetencionesHeaderTableName = headerDAL.GetHeaderTableName("gRetenciones")
      Dim gTrasladosHeaderTableName = headerDAL.GetHeaderTableName("gTraslados")
      If String.IsNullOrEmpty(HeaderTableName) = False Then
        Dim Query = My.Resources.g_query_valorimpuestos
        Query = Query.Replace("MESPARAM", CStr(Mes))
        Query = Query.Replace("ANIOPARAM", CStr(Anio))
        Query = Query.Replace("ORIGENPARAM", Origen)
        Query = Query.Replace(m_BookName, HeaderTableName)
        Query = Query.Replace("gRetenciones", gRetencionesHeaderTableName)
        Query = Query.Replace("gTraslados", gTrasladosHeaderTableName)
        Dim dtResult = SqlHelper.ExecuteDatatable(Query, Me.ConnectionString)
        If dtResult IsNot Nothing Then
          If dtResult.Rows.Count > 0 Then
            Return dtResult
          End If
        End If
      End If
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Returns the XML column of the header row whose UUID equals the given value. An empty string
  ''' means the scalar call gave Nothing, and Nothing means the header table name was empty.
  ''' </summary>
  Public Function GetGenericXML(ByVal gMaestraUUID As String) As String
    Try
      Dim headerDAL = New NASA.CONSOFT.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = Me.m_ConnectionString}
      Me.HeaderTableName = headerDAL.GetHeaderTableName(Me.BookName)

      If String.IsNullOrEmpty(HeaderTableName) = False Then
        ' Input longer than 36 characters loses a trailing hyphen followed by 1 to 5 digits. For
        ' example, a 36-character UUID followed by "-2" is reduced to the bare UUID. A plain
        ' 36-character value is never altered.
        If gMaestraUUID.Length > 36 Then
          gMaestraUUID = Regex.Replace(gMaestraUUID, "-[0-9]{1,5}$", "")
        End If

        ' This is an exact match, unlike CancelOnSatellite's prefix match. If several rows share
        ' the UUID, ExecuteScalar returns the first row's value.
        Dim str = String.Format("SELECT {2} FROM {0} WHERE (NUM_DOC > 0) AND ({3} = '{1}') ", _
                                HeaderTableName, EscapeSql(gMaestraUUID), FieldName.XML, FieldName.uuid)
        Dim XML = SqlHelper.ExecuteScalar(str, Me.ConnectionString)
        ' A NULL XML comes back as DBNull, whose ToString gives an empty string, the same result
        ' as no match.
        If XML IsNot Nothing Then
          Return XML.ToString
        Else
          Return String.Empty
        End If
      End If
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Same as GetGenericXML, but looks up the row by NUM_DOC. The integer is formatted into the SQL
  ''' text directly, so no escaping is involved.
  ''' </summary>
  Public Function GetXML(ByVal gMaestraID As Integer) As String
    Try
      Dim headerDAL = New NASA.CONSOFT.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = Me.m_ConnectionString}
      Me.HeaderTableName = headerDAL.GetHeaderTableName(Me.BookName)
      If String.IsNullOrEmpty(HeaderTableName) = False Then
        ' NUM_DOC > 0 makes a zero or negative gMaestraID return the no-match result.
        Dim str = String.Format("SELECT {2} FROM {0} WHERE (NUM_DOC > 0) AND (NUM_DOC = {1}) ", _
                                HeaderTableName, gMaestraID, FieldName.XML)
        Dim XML = SqlHelper.ExecuteScalar(str, Me.ConnectionString)
        If XML IsNot Nothing Then
          Return XML.ToString
        Else
          Return String.Empty
        End If
      End If
    Catch ex As Exception
      Throw New Exception(ex.Message)
    End Try
    Return Nothing
  End Function

  ''' <summary>
  ''' Writes the cancellation flag and Informacion from MaestraInfo onto the matching header rows
  ''' and returns True once the update has run, whatever number of rows it touched. It has no
  ''' try/catch, so database errors reach the caller unchanged. A missing header table raises an
  ''' exception instead of returning False.
  ''' </summary>
  Public Overridable Function CancelOnSatellite(ByVal MaestraInfo As EntityObjects.CLS_gMaestraInfo,
                               ByVal FieldName As CLS_gMaestraInfo.FieldNames) As Boolean
    Dim myDAL As New NASA.CONSOFT.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.m_ConnectionString}
    ' A local variable shadows the HeaderTableName field, so this method leaves the field's value
    ' from earlier calls as it was.
    Dim HeaderTableName As String = myDAL.GetHeaderTableName(BookName)
    If String.IsNullOrEmpty(HeaderTableName) = False Then
      Dim sqlstr As String = String.Empty
      sqlstr += String.Format("update {0} set ", HeaderTableName)
      ' The status-change date is set only the first time. A row that already has a value keeps it
      ' on later calls.
      sqlstr += String.Format("{0} = case when {0} is null then getdate() else {0} end,", FieldName.FechaCambioEstatus)
      sqlstr += String.Format("{0} = {1} ,", FieldName.Cancelado, If(MaestraInfo.Cancelado, 1, 0))
      sqlstr += String.Format("{0} = '{1}' ", FieldName.Informacion, EscapeSql(MaestraInfo.Informacion))
      ' This is a prefix LIKE, so every row whose UUID starts with the given value is updated,
      ' including suffixed variants such as "<uuid>-2". A Nothing or empty UUID escapes to '',
      ' giving LIKE '%', which matches every row with a non-NULL UUID.
      sqlstr += String.Format("where {0} like '{1}%' ", FieldName.uuid, EscapeSql(MaestraInfo.uuid))

      DataAccess.SqlHelper.ExecuteNonQuery(sqlstr, ConnectionString)
      Return True
    Else
      Throw New Exception(String.Format("No fue posible encontrar la tabla de encabezado del book {0}.", m_BookName))
    End If
  End Function

  ''' <summary>
  ''' Doubles each single quote so the value can sit inside a '...' SQL literal. For example,
  ''' O'Brien becomes O''Brien. Nothing becomes an empty string.
  ''' </summary>
  Private Shared Function EscapeSql(ByVal value As String) As String
    If value Is Nothing Then Return String.Empty
    Return value.Replace("'", "''")
  End Function

  ''' <summary>
  ''' Pulls out each single-quoted item, and a doubled quote inside an item counts as part of that
  ''' item. Each item is unescaped and then re-escaped before being re-quoted. For example,
  ''' 'Clientes','O''Neil' yields 'Clientes','O''Neil', and text outside quotes, such as an unquoted
  ''' Clientes, is discarded.
  ''' </summary>
  Private Shared Function QuoteOrigenList(ByVal value As String) As String
    Dim items As New List(Of String)
    If value IsNot Nothing Then
      ' Each item's text is unescaped with Replace("''", "'") before EscapeSql, so an
      ' already-doubled quote is not doubled a second time.
      For Each m As Match In Regex.Matches(value, "'((?:[^']|'')*)'")
        items.Add("'" & EscapeSql(m.Groups(1).Value.Replace("''", "'")) & "'")
      Next
    End If
    ' With no quoted items, the method returns '', so IN ('') matches only rows whose Origen is an
    ' empty string instead of producing invalid SQL.
    If items.Count = 0 Then Return "''"
    Return String.Join(",", items)
  End Function

End Class
