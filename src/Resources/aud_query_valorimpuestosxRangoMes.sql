SELECT Maestra.NUM_DOC, Maestra.Origen, Maestra.Serie, Maestra.Folio, Maestra.uuid, Maestra.FechaFacturacion,
       Maestra.RFCEmisor, Maestra.RFCReceptor, Maestra.Subtotal, Maestra.Descuento, Maestra.Iva, Maestra.ISHImporte, Maestra.Total
FROM gMaestra Maestra
WHERE (Maestra.NUM_DOC > 0) AND (Maestra.Año = ANIOPARAM) AND (MONTH(Maestra.FechaFacturacion) >= MESINICIALPARAM) AND (MONTH(Maestra.FechaFacturacion) <= MESFINALPARAM)
  AND (Maestra.Origen IN (ORIGENPARAM))
ORDER BY Maestra.NUM_DOC
