SELECT Maestra.Origen, COUNT(*) AS Facturas, SUM(COALESCE(Maestra.Subtotal, 0)) AS Subtotal,
       SUM(COALESCE(Maestra.Descuento, 0)) AS Descuento, SUM(COALESCE(Traslados.Importe, 0)) AS Trasladados,
       SUM(COALESCE(Retenciones.Importe, 0)) AS Retenidos, SUM(COALESCE(Maestra.Total, 0)) AS Total
FROM gMaestra Maestra
LEFT OUTER JOIN (SELECT IdFactura, SUM(Importe) AS Importe FROM gTraslados GROUP BY IdFactura) Traslados ON Traslados.IdFactura = Maestra.NUM_DOC
LEFT OUTER JOIN (SELECT IdFactura, SUM(Importe) AS Importe FROM gRetenciones GROUP BY IdFactura) Retenciones ON Retenciones.IdFactura = Maestra.NUM_DOC
WHERE (Maestra.NUM_DOC > 0) AND (Maestra.Año = ANIOPARAM) AND (MONTH(Maestra.FechaFacturacion) >= MESINICIALPARAM) AND (MONTH(Maestra.FechaFacturacion) <= MESFINALPARAM)
  AND (Maestra.Origen IN (ORIGENPARAM))
GROUP BY Maestra.Origen
ORDER BY Maestra.Origen
