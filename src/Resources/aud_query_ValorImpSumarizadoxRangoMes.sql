SELECT Maestra.Origen, COUNT(*) AS Facturas, SUM(COALESCE(Maestra.Subtotal, 0)) AS Subtotal,
       SUM(COALESCE(Maestra.Descuento, 0)) AS Descuento, SUM(COALESCE(Maestra.Iva, 0)) AS Iva,
       SUM(COALESCE(Maestra.ISHImporte, 0)) AS ISHImporte, SUM(COALESCE(Maestra.Total, 0)) AS Total
FROM gMaestra Maestra
WHERE (Maestra.NUM_DOC > 0) AND (Maestra.Año = ANIOPARAM) AND (MONTH(Maestra.FechaFacturacion) >= MESINICIALPARAM) AND (MONTH(Maestra.FechaFacturacion) <= MESFINALPARAM)
  AND (Maestra.Origen IN (ORIGENPARAM))
GROUP BY Maestra.Origen
ORDER BY Maestra.Origen
