/*
 * Builds two sales reports into the shared DataSet ds: a control listing of entered sales and a
 * movement listing of sold products. Both methods clear ds, assemble SQL from a fixed query plus
 * the caller's condiciones fragment, and reload the template from direccion to get the Detalle and
 * Cabecera tables. They then open sqlc through ser and stream rows with dr into Detalle. After all
 * detail rows they add a single Cabecera row carrying the filter descriptions. Amounts in a
 * currency other than codMoneda are converted with the sale's own rate and the report rate in
 * cotizacion.
 */
using System;
using BD;
using System.Data.SqlClient;
using System.Data;

namespace TalnoTec
{
    public partial class Informes
    {
        /// <summary>
        /// Produces one Detalle row per sale line (header totals repeat on every line of the same
        /// sale) plus one Cabecera row. The range codes themselves only take effect through
        /// condiciones. The description and label arguments are only copied into the header.
        /// </summary>
        public DataSet infControlCargaVentas(
            long codMoneda, string moneda_informe, string cotizacion, int candecimales,
            string sucursal_Desde, string sucursal_Descripcion_Desde,
            string sucursal_Hasta, string sucursal_Descripcion_Hasta,
            string cliente_desde, string cli_descripcion_desde,
            string cliente_hasta, string cli_descripcion_hasta,
            string vendedor_desde, string vend_descripcion_desde,
            string vendedor_hasta, string vend_descripcion_hasta,
            string comprobanteDesde, string comprobanteDescripcionDesde,
            string comprobanteHasta, string comprobanteDescripcionHasta,
            string numeroDesde, string numeroHasta,
            string zona_desde, string zona_descripcion_desde,
            string zona_hasta, string zona_descripcion_hasta,
            string monedaDesde, string monedaDescripciondesde,
            string monedaHasta, string monedaDescripcionHasta,
            string fechaDesde, string fechaHasta, string condiciones, byte titulo, byte total, byte tipoVenta, byte modalidad, string orden)
        {
            // Clearing first drops rows from the previous report, because ds is shared by every
            // report method of the class.
            ds.Clear();
            sql = "";
            // Only active sales (ESTADO = 0) of empCodigo are read. condiciones is appended
            // directly after that filter, so it must start with a connective such as AND, or be
            // empty. orden is spliced into CAST(... AS DATETIME) and must name a date column.
            // TOTALFACTURA is exenta + gravada + IVA - discount, e.g. 100 + 50 + 5 - 10 = 145.
            // Because every join is inner, a sale whose customer has no matching ZONA row, or
            // which has no detail lines, does not appear.
            sql = " SELECT V.CODVENTA AS CODVENTA, RTRIM (V.NUMVENTA) AS NUMERO, RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, " +
                  " V.PORCENTAJEDESCUENTO AS DESCUENTO, V.COTIZACION1 AS COTIZACION, " +
                  " CONVERT(VARCHAR(10), V.FECGRA, 103) AS FECHAINGRESO, " +
                  " CONVERT(VARCHAR(10),V.FECHAVENTA,103) AS FECHAVENTA, " +
                  " V.TOTALEXENTA AS TOTALEXENTA, V.TOTALGRAVADA AS TOTALGRAVADA, " +
                  " V.TOTALIVA AS TOTALIVA, V.ESTADO AS ESTADO, V.TOTALDESCUENTO AS MONTODESCUENTO, " +
                  " (V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) AS TOTALFACTURA, " +
                  " VD.CANTIDADVENTA AS CANTIDAD, VD.PRECIOVENTABRUTO AS PRECIOVENTABRUTO, VD.PRECIOVENTANETO AS PRECIOVENTANETO, " +
                  " M.CODMONEDA, RTRIM(M.DESMONEDA) AS MONEDA, P.CODPRODUCTO AS CODPRODUCTO, " +
                  " RTRIM(T.DESCOMPROBANTE) AS TIPOCOMPROBANTE, RTRIM(VE.NUMVENDEDOR) + ' - ' + RTRIM(VE.DESVENDEDOR) AS VENDEDOR, " +
                  " RTRIM(P.CODIGOBARRA) AS CODIGO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION, " +
                  " RTRIM(Z.DESZONA) AS ZONA, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS SUCURSAL, " +
                  " LTRIM(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE, RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, " +
                  " CL.LIMCREDITO AS LIMITECREDITO, V.MODALIDADPAGO, V.FECGRA AS FECGRA,ISNULL(V.TIPOPRECIO,0) AS TIPOPRECIO " +
                  " FROM VENTAS V INNER JOIN TIPOCOMPROBANTE T ON V.CODCOMPROBANTE = T.CODCOMPROBANTE " +
                  " INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " +
                  " INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA " +
                  " INNER JOIN VENDEDOR VE ON V.CODVENDEDOR = VE.CODVENDEDOR " +
                  " INNER JOIN CLIENTES CL ON V.CODCLIENTE = CL.CODCLIENTE " +
                  " INNER JOIN ZONA Z ON CL.CODZONA = Z.CODZONA " +
                  " INNER JOIN VENTASDETALLE VD ON V.CODVENTA = VD.CODVENTA " +
                  " INNER JOIN PRODUCTOS P ON VD.CODPRODUCTO = P.CODPRODUCTO " +
                  " WHERE V.CODEMPRESA = " + empCodigo + " AND V.ESTADO = 0 " + condiciones +
                  "  ORDER BY NUMSUCURSAL, CAST(" + orden + " AS DATETIME), NUMERO, LINEANUMERO ";

            try
            {
                ds.ReadXml(direccion);
                ser.Abrir(ref sqlc);
                cmd.Connection = sqlc;
                // CommandTimeout is in seconds, so this lets a long report run far beyond the
                // 30-second default.
                cmd.CommandTimeout = 300000;
                cmd.CommandText = sql;
                // The reader is forward-only and keeps sqlc busy until the connection is closed in
                // the finally blocks.
                dr = cmd.ExecuteReader();

                try
                {
                    while (dr.Read())
                    {
                        row = ds.Tables["Detalle"].NewRow();
                        row["Campo1"] = dr["NUMSUCURSAL"];
                        // The printed date follows the sort column. The comparison is ordinal and
                        // case-sensitive, so only the exact text "V.FECHAVENTA" selects the sale
                        // date. Any other value, including "v.fechaventa", prints the entry date.
                        if (string.CompareOrdinal(orden, "V.FECHAVENTA") == 0)
                            row["Campo2"] = dr["FECHAVENTA"];
                        else
                        {
                            row["Campo2"] = dr["FECHAINGRESO"];
                        }
                        row["Campo15"] = dr["SUCURSAL"];
                        row["Campo3"] = dr["NUMTIPOCOMPRO"];
                        row["Campo17"] = dr["TIPOCOMPROBANTE"];
                        row["Campo4"] = dr["NUMERO"];
                        row["Campo5"] = dr["CLIENTE"];
                        row["Campo6"] = dr["VENDEDOR"];
                        row["Campo7"] = dr["MONEDA"];
                        row["Campo8"] = dr["CODIGO"];
                        row["Campo9"] = dr["DESCRIPCION"];
                        row["Campo12"] = dr["ZONA"];
                        row["Campo14"] = dr["NUMCLIENTE"];
                        row["Numero1"] = dr["COTIZACION"];
                        row["Numero2"] = dr["CANTIDAD"];
                        row["Numero3"] = dr["PRECIOVENTABRUTO"];
                        row["Numero4"] = dr["PRECIOVENTANETO"];
                        // With total = 1 the line total uses the gross price, otherwise the net
                        // price. For example, 3 units at gross 10 and net 9 give 30 or 27.
                        if (total == 1)
                            row["Numero13"] = Convert.ToDecimal(dr["CANTIDAD"]) * Convert.ToDecimal(dr["PRECIOVENTABRUTO"]);
                        else
                        {
                            row["Numero13"] = Convert.ToDecimal(dr["CANTIDAD"]) * Convert.ToDecimal(dr["PRECIOVENTANETO"]);
                        }
                        // Only TIPOPRECIO 1 is retail. Any other value, including the 0 produced
                        // by ISNULL for a missing price type, prints as wholesale.
                        if (Convert.ToInt32(dr["TIPOPRECIO"]) == 1)
                            row["Campo10"] = "MINORISTA";
                        else
                        {
                            row["Campo10"] = "MAYORISTA";
                        }
                        row["Numero6"] = dr["TOTALEXENTA"];
                        row["Numero7"] = dr["TOTALGRAVADA"];
                        row["Numero8"] = dr["TOTALIVA"];
                        row["Numero9"] = dr["MONTODESCUENTO"];
                        row["Numero10"] = dr["TOTALFACTURA"];
                        row["Numero11"] = dr["DESCUENTO"];
                        // Only MODALIDADPAGO 0 prints as cash. Every other value is shown as
                        // credit.
                        if (Convert.ToInt32(dr["MODALIDADPAGO"]) == 0)
                            row["Campo13"] = "CONTADO";
                        else
                        {
                            row["Campo13"] = "CRÉDITO";
                        }
                        // In the report currency the values are copied. Otherwise each is
                        // multiplied by the sale's COTIZACION and divided by the report rate. For
                        // example, a total of 100 at rate 7000 with cotizacion "1" gives 700000.
                        // cotizacion is parsed with the current culture, and the converted values
                        // are doubles. Numero5 always uses the net price, whatever total says.
                        if (codMoneda == Convert.ToInt64(dr["CODMONEDA"]))
                        {
                            row["Numero12"] = dr["TOTALFACTURA"];
                            row["Numero5"] = Convert.ToDecimal(dr["CANTIDAD"]) * Convert.ToDecimal(dr["PRECIOVENTANETO"]);
                        }
                        else
                        {
                            row["Numero12"] = (Convert.ToDouble(dr["TOTALFACTURA"]) * Convert.ToDouble(dr["COTIZACION"])) / Convert.ToDouble(cotizacion);
                            row["Numero5"] = ((Convert.ToDouble(dr["CANTIDAD"]) * Convert.ToDouble(dr["PRECIOVENTANETO"])) * Convert.ToDouble(dr["COTIZACION"])) / Convert.ToDouble(cotizacion);
                        }
                        row["Campo20"] = dr["FECGRA"];
                        ds.Tables["Detalle"].Rows.Add(row);
                    }//fin while
                    // The header row is added even when the query returned no lines, so the report
                    // still prints its title and filters.
                    row = ds.Tables["Cabecera"].NewRow();
                    row["Numero1"] = titulo;
                    row["Campo1"] = empDescripcion;
                    row["Campo16"] = sucursal_Descripcion_Desde;
                    row["Campo17"] = sucursal_Descripcion_Hasta;
                    row["Campo18"] = cli_descripcion_desde;
                    row["Campo19"] = cli_descripcion_hasta;
                    row["Campo20"] = vend_descripcion_desde;
                    row["Campo21"] = vend_descripcion_hasta;
                    row["Campo22"] = comprobanteDescripcionDesde;
                    row["Campo23"] = comprobanteDescripcionHasta;
                    row["Campo24"] = numeroDesde;
                    row["Campo25"] = numeroHasta;
                    row["Campo26"] = zona_descripcion_desde;
                    row["Campo27"] = zona_descripcion_hasta;
                    row["Campo31"] = monedaDesde;
                    row["Campo32"] = monedaHasta;
                    row["Campo14"] = fechaDesde;
                    row["campo15"] = fechaHasta;

                    row["Campo2"] = moneda_informe;
                    row["Numero2"] = cotizacion;

                    if (tipoVenta == 1) row["campo3"] = "Minorista";
                    else if (tipoVenta == 2) row["campo3"] = "Mayorista";

                    if (modalidad == 1) row["campo4"] = "CONTADO";
                    else if (modalidad == 2) row["campo4"] = "CRÉDITO";
                    else row["campo4"] = "TODOS";

                    ds.Tables["Cabecera"].Rows.Add(row);
                }
                catch (SqlException ex)
                {
                    // This inner handler catches only SqlException. Any other error, such as a
                    // failed conversion inside the loop, reaches the outer catch.
                    Microsoft.VisualBasic.Interaction.MsgBox(ex.ToString(), Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
                }
                finally
                {
                    ser.Cerrar(ref sqlc);
                }
            }

            catch (Exception ex)
            {
                Microsoft.VisualBasic.Interaction.MsgBox(ex.ToString(), Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
            }
            finally
            {
                ser.Cerrar(ref sqlc);
            }
            // ds is returned even after an error and may hold only the rows added before it.
            return ds;
        }
        /// <summary>
        /// Lists sold products with their cash register and shift. Inner joins to CAJA through
        /// NUMCAJA and to TURNO drop any sale without a matching register or shift.
        /// </summary>
        public DataSet InfMovimientoVenta(
          long codMoneda, string moneda_informe, string cotizacion, int canDecimales, 
          string sucursal_desde, string suc_descripcion_desde,string sucursal_hasta, string suc_descripcion_hasta, 
          string cliente_desde, string cli_descripcion_desde, string cliente_hasta, string cli_descripcion_hasta, 
          string vendedor_desde, string vend_descripcion_desde, string vendedor_hastas, string vend_descripcion_hasta, 
          string producto_desde, string producto_descripcion_desde, string producto_hasta, string producto_descripcion_hasta, 
          string fecha_desde, string fecha_hasta, string caja_desde, string caja_hasta, 
          string turno_desde, string turno_descripcion_desde, string turno_hasta, string turno_descripcion_hasta,
          string condiciones, byte titulo, byte tipoVenta, byte modalidad)
        {
            ds.Clear();
            sql = "";
            // MONTODESCUENTO is gross price × quantity × line discount percent / 100, e.g. 50 × 2
            // × 5 / 100 = 5. MONTODESCUENTOINFORME also multiplies by the sale rate, so dividing
            // it by the report rate later converts it. Rows are grouped by branch, then product
            // code and currency, then date and voucher.
            sql = " SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS SUCURSAL, " +
                  " CONVERT(VARCHAR(10),V.FECHAVENTA,103) AS FECHAVENTA, V.MODALIDADPAGO, " +
                  " RTRIM(T.DESCOMPROBANTE) AS TIPOCOMPROBANTE, RTRIM (V.NUMVENTA) AS NROCOMPROBANTE, " +
                  " RTRIM(RTRIM(CL.APELLIDO)+' '+RTRIM(CL.NOMBRE))AS CLIENTE, RTRIM(VE.DESVENDEDOR) AS VENDEDOR, " +
                  " V.COTIZACION1 AS COTIZACION, RTRIM(P.CODIGOBARRA) AS CODIGO, RTRIM(P.DESPRODUCTO) AS DESCRIPCION, " +
                  " VD.CANTIDADVENTA AS CANTIDAD, VD.PRECIOVENTABRUTO AS PRECIOVENTABRUTO, " +
                  " VD.PRECIOVENTANETO AS PRECIOVENTANETO, ISNULL(Vd.PORCENCOMI,0) AS PROMEDIOCOMISION, " +
                  " ((VD.PRECIOVENTABRUTO * VD.CANTIDADVENTA * VD.[DESC]) / 100) AS MONTODESCUENTO, " +
                  " ((VD.PRECIOVENTABRUTO * VD.CANTIDADVENTA * VD.[DESC] * V.COTIZACION1) / 100) AS MONTODESCUENTOINFORME, " +
                  " RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS MONEDA, M.CODMONEDA AS CODMONEDA, " +
                  " RTRIM(C.NUMEROCAJA) AS CAJA, (RTRIM(TUR.NUMTURNO) + '   ' + RTRIM(TUR.DESTURNO)) AS TURNO " +
                  " FROM VENTAS V " +
                  " INNER JOIN CLIENTES CL ON V.CODCLIENTE = CL.CODCLIENTE " +
                  " INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA " +
                  " INNER JOIN TIPOCOMPROBANTE T ON V.CODCOMPROBANTE = T.CODCOMPROBANTE " +
                  " INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL " +
                  " INNER JOIN VENDEDOR VE ON V.CODVENDEDOR = VE.CODVENDEDOR " +
                  " INNER JOIN VENTASDETALLE VD ON V.CODVENTA = VD.CODVENTA " +
                  " INNER JOIN PRODUCTOs P ON VD.CODPRODUCTO = P.CODPRODUCTO " +
                  " INNER JOIN CAJA C ON V.NUMCAJA = C.NUMCAJA " +
                  " INNER JOIN TURNO TUR ON V.CODTURNO = TUR.CODTURNO " +
                  " WHERE V.ESTADO = 0 AND V.CODEMPRESA = " + empCodigo + " " + condiciones +
                  "  ORDER BY NUMSUCURSAL, CODIGO, NUMMONEDA, CAST(FECHAVENTA AS DATETIME), TIPOCOMPROBANTE, NROCOMPROBANTE ";
            try
            {
                ds.ReadXml(direccion);
                ser.Abrir(ref sqlc);
                cmd.Connection = sqlc;
                cmd.CommandText = sql;
                // This method has no inner handler. Any error while reading goes straight to the
                // single catch below, after which the partly filled ds is still returned.
                dr = cmd.ExecuteReader();
                while (dr.Read())
                {
                    row = ds.Tables["Detalle"].NewRow();
                    row["Campo1"] = dr["NUMSUCURSAL"];
                    row["Campo11"] = dr["SUCURSAL"];
                    row["Campo10"] = dr["CODIGO"];
                    row["Campo6"] = dr["DESCRIPCION"];
                    row["Campo8"] = dr["NUMMONEDA"];
                    row["Campo9"] = dr["MONEDA"];
                    row["Campo4"] = dr["NROCOMPROBANTE"];
                    row["Campo3"] = dr["TIPOCOMPROBANTE"];
                    row["Campo5"] = dr["CLIENTE"];
                    row["Campo7"] = dr["VENDEDOR"];
                    row["Campo2"] = dr["FECHAVENTA"];
                    row["Numero1"] = dr["CANTIDAD"];
                    row["Numero2"] = dr["PRECIOVENTABRUTO"];
                    row["Numero3"] = dr["PRECIOVENTANETO"];
                    // Numero4 and Numero5 stay in the sale's own currency, while Numero6 and
                    // Numero7 below hold the report-currency figures.
                    row["Numero4"] = Convert.ToDecimal(dr["CANTIDAD"]) * Convert.ToDecimal(dr["PRECIOVENTABRUTO"]);
                    row["Numero5"] = dr["MONTODESCUENTO"];
                    row["Campo13"] = dr["CAJA"];
                    row["Campo14"] = dr["TURNO"];
                    // Unlike the control report, the converted amount here is gross, not net. For
                    // example, 2 units at gross 50 and sale rate 7000, with cotizacion "1", give
                    // 700000, and a 5% discount gives 35000 / 1 = 35000.
                    if (codMoneda == Convert.ToInt64(dr["CODMONEDA"]))
                    {
                        row["Numero6"] = Convert.ToDecimal(dr["CANTIDAD"]) * Convert.ToDecimal(dr["PRECIOVENTABRUTO"]);
                        row["Numero7"] = dr["MONTODESCUENTO"];
                    }
                    else
                    {

                        row["Numero6"] = ((Convert.ToDouble(dr["CANTIDAD"]) * Convert.ToDouble(dr["PRECIOVENTABRUTO"])) * Convert.ToDouble(dr["COTIZACION"])) / Convert.ToDouble(cotizacion);
                        row["Numero7"] = (Convert.ToDouble(dr["MONTODESCUENTOINFORME"])) / Convert.ToDouble(cotizacion);
                    }
                    // This is the line's commission percent as stored, 0 when null. It is not
                    // averaged here.
                    row["Numero8"] = dr["PROMEDIOCOMISION"];
                    if (Convert.ToInt32(dr["MODALIDADPAGO"]) == 0)
                        row["Campo12"] = "CONTADO";
                    else
                    {
                        row["Campo12"] = "CRÉDITO";
                    }
                    ds.Tables["Detalle"].Rows.Add(row);
                }//fin while
                //Cargar Datos de Cabecera
                row = ds.Tables["Cabecera"].NewRow();
                // The header layout differs from the control report: the currency name goes to
                // Campo14 and the date range to Campo24 and Campo25.
                row["Numero1"] = titulo;
                row["Campo1"] = empDescripcion;
                row["Campo16"] = suc_descripcion_desde;
                row["Campo17"] = suc_descripcion_hasta;
                row["Campo18"] = cli_descripcion_desde;
                row["Campo19"] = cli_descripcion_hasta;
                row["Campo20"] = vend_descripcion_desde;
                row["Campo21"] = vend_descripcion_hasta;
                row["Campo22"] = producto_descripcion_desde;
                row["Campo23"] = producto_descripcion_hasta;
                row["Campo24"] = fecha_desde;
                row["Campo25"] = fecha_hasta;
                row["Campo26"] = caja_desde;
                row["Campo27"] = caja_hasta;
                row["Campo28"] = turno_descripcion_desde;
                row["Campo29"] = turno_descripcion_hasta;
                row["Campo14"] = moneda_informe;
                row["Numero2"] = cotizacion;

                if (tipoVenta == 1) row["campo3"] = "Minorista";
                else if (tipoVenta == 2) row["campo3"] = "Mayorista";

                if (modalidad == 1) row["campo4"] = "CONTADO";
                else if (modalidad == 2) row["campo4"] = "CRÉDITO";
                else row["campo4"] = "TODOS";

                ds.Tables["Cabecera"].Rows.Add(row);
            }

            catch (Exception ex)
            {
                Microsoft.VisualBasic.Interaction.MsgBox(ex.ToString(), Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
            }
            finally
            {
                ser.Cerrar(ref sqlc);
            }
            // The same shared ds instance is returned, so a later report call clears what the
            // caller holds.
            return ds;
        }
    }
}
