SELECT Maestra.NUM_DOC, Maestra.Origen, Maestra.Serie, Maestra.Folio, Maestra.uuid, Maestra.FechaFacturacion,
       Maestra.RFCEmisor, Maestra.RFCReceptor, Maestra.Subtotal, Maestra.Descuento, Maestra.Total,
       COALESCE(Traslados.Importe, 0) AS Trasladados, COALESCE(Retenciones.Importe, 0) AS Retenidos
FROM gMaestra Maestra
LEFT OUTER JOIN (SELECT IdFactura, SUM(Importe) AS Importe FROM gTraslados GROUP BY IdFactura) Traslados ON Traslados.IdFactura = Maestra.NUM_DOC
LEFT OUTER JOIN (SELECT IdFactura, SUM(Importe) AS Importe FROM gRetenciones GROUP BY IdFactura) Retenciones ON Retenciones.IdFactura = Maestra.NUM_DOC
WHERE (Maestra.NUM_DOC > 0) AND (Maestra.Año = ANIOPARAM) AND (MONTH(Maestra.FechaFacturacion) = MESPARAM)
  AND (Maestra.Origen IN (ORIGENPARAM))
ORDER BY Maestra.NUM_DOC
