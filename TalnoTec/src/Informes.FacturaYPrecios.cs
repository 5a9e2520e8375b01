/*
 * Builds the report DataSets for a printed sales invoice, a list of price list types and a list of
 * price priorities. All three methods follow one pattern. Each clears the shared ds, builds its
 * query in the shared sql field, reloads ds from direccion, and opens sqlc through ser. It then
 * fills "Detalle" rows and one "Cabecera" row from the query results, shows any exception in a
 * message box, closes the connection in finally and returns ds. ds, sql, cmd, row, da, dr and sqlc
 * are class fields shared by every call, so two of these methods must not run at the same time on
 * one instance.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using Funcion;
using System.Windows.Forms;
using Microsoft.VisualBasic;

namespace TalnoTec
{
    public partial class Informes
    {

        /// <summary>
        /// Prints one sale. A single query returns one row per sale line, with the sale, client,
        /// seller and user columns repeated on every row. With detalle true it writes one Detalle
        /// row per line. With detalle false it writes a single summary row. It then adds optional
        /// subtotal and discount rows, blank filler rows and a "PIE" footer whose totals are
        /// reconciled against the totals stored on the sale. If an exception is caught, ds is
        /// returned with whatever rows were written before it.
        /// </summary>
        public DataSet ImpFacturaVenta(long codventa, int candecimales, string presupuestos, bool detalle, string Caja, string Cajero)
        {
            decimal desc = 0;
            long tipoventa = 0;
            decimal totalven = 0, descuento = 0, tiva = 0, totalgravado = 0;
            decimal totalexenta = 0;
            ds.Clear();
            sql = "";
            // codventa is concatenated straight into the text. ORDER BY VD.LINEANUMERO keeps the
            // printed lines in entry order. Because these are inner joins, a line whose product,
            // IVA rate or unit is missing returns no row.
            sql = "/*CABECERA*/ "
                + "SELECT V.NUMVENTA AS NUMERO, V.NUMVENTATIMBRADO AS NUMVENTATIMBRADO, CONVERT(VARCHAR(10), V.FECHAVENTA, 103) AS FECHAVENTA, "
                + "V.MODALIDADPAGO AS MODALIDADPAGO, V.CODMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, V.COTIZACION1 AS COTIZACION, V.TIPOVENTA, "
                + "V.PORCENTAJEDESCUENTO, V.TOTALEXENTA, V.TOTALGRAVADA, V.TOTALDESCUENTO, V.TOTALIVA, I.COHEFICIENTE, RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, "
                + "RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE) AS CLIENTE, RTRIM(CL.RUC) AS RUC, RTRIM(CL.NUMCEDULA) AS NUMCEDULA, "
                + "RTRIM(CL.DIRECCION) AS DIRECCION, ISNULL(LTRIM(RTRIM(V.DIRENVIO)),'') AS DIRENVIO, "
                + " ISNULL(RTRIM(CL.TELEFONO),0) AS TELEFONO, ISNULL(RTRIM(CL.CELULAR),0) AS CELULAR, RTRIM(VEN.DESVENDEDOR) AS DESVENDEDOR, RTRIM(VEN.NUMVENDEDOR) AS NUMVENDEDOR, "
                + "RTRIM(US.DESUSUARIO) AS USUARIO, "
                + "/*DETALLE*/ "
                + "VD.CANTIDADVENTA, ISNULL(VD.COSTOPROMEDIO,0) AS COSTOPROMEDIO, VD.COSTOULTIMO, VD.PRECIOVENTABRUTO, VD.PRECIOVENTANETO, VD.PRECIOVENTALISTA, "
                + "VD.IVA, VD.[DESC], VD.PORCENCOMI, RTRIM(U.DESMEDIDA) AS DESMEDIDA, RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, ISNULL(RTRIM(P.DESPRODUCTO),'') AS DESPRODUCTO "
                + "FROM VENTAS V "
                + "INNER JOIN CLIENTES CL ON V.CODCLIENTE = CL.CODCLIENTE "
                + "INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA "
                + "INNER JOIN SUCURSAL S ON V.CODSUCURSAL = S.CODSUCURSAL "
                + "INNER JOIN VENDEDOR VEN ON V.CODVENDEDOR = VEN.CODVENDEDOR "
                + "INNER JOIN VENTASDETALLE VD ON V.CODVENTA = VD.CODVENTA "
                + "INNER JOIN PRODUCTOS P ON VD.CODPRODUCTO = P.CODPRODUCTO "
                + "INNER JOIN IVA I ON P.CODIVA = I.CODIVA "
                + "INNER JOIN UNIDADMEDIDA U ON P.CODMEDIDA = U.CODMEDIDA "
                + "INNER JOIN USUARIO US ON V.CODUSUARIO = US.CODUSUARIO AND V.CODEMPRESA = US.CODEMPRESA "
                + "WHERE V.CODVENTA = " + codventa
                + " ORDER BY VD.LINEANUMERO";


            try
            {

                // Loads the contents of direccion into ds; the Cabecera and Detalle tables written
                // below are taken to be defined there.
                ds.ReadXml(direccion);
                ser.Abrir(ref sqlc);
                cmd.Connection = sqlc;

                cmd.CommandText = sql;
                DataTable tabla = new DataTable("VENTA");
                da = new SqlDataAdapter(cmd);
                da.Fill(tabla);

                // Runs exactly once with i = 1. The value of i is written to Campo1 of every
                // Detalle row to group them.
                for (int i = 1; i <= 1; i++)
                {
                    totalven = 0;

                    if (i == 1)
                    {
                        row = ds.Tables["Cabecera"].NewRow();
                        // The Cabecera row carries only candecimales, in Numero1.
                        row["Numero1"] = candecimales;
                        ds.Tables["Cabecera"].Rows.Add(row);
                    }

                    decimal monto = 0, cantidad = 0, importe = 0, grav5 = 0, grav10 = 0, totalfactura = 0, ifresultado = 0;
                    decimal descexenta = 0, desciva10 = 0, descimporte = 0, desc5 = 0, desc10 = 0;
                    for (int j = 0; j <= tabla.Rows.Count - 1; j++)
                    {
                        if (detalle == true)
                        {
                            row = ds.Tables["Detalle"].NewRow();
                            row["Campo1"] = i;
                            row["Campo2"] = " " + tabla.Rows[j]["NUMERO"] + " ";
                            row["Campo10"] = Caja + " - " + Cajero;

                            // TELEFONO comes through ISNULL(...,0), so a null phone arrives as "0"
                            // rather than empty; CELULAR is used only when the trimmed phone text
                            // is empty.
                            if (Convert.ToString(tabla.Rows[j]["TELEFONO"]) != "")
                                row["Campo18"] = tabla.Rows[j]["TELEFONO"];
                            else
                            {
                                row["Campo18"] = tabla.Rows[j]["CELULAR"];
                            }
                            // A non-empty DIRENVIO (trimmed in SQL) takes the place of the
                            // client's address.
                            if (Convert.ToString(tabla.Rows[j]["DIRENVIO"]).Length == 0) row["Campo20"] = tabla.Rows[j]["DIRECCION"];
                            else
                                row["Campo20"] = tabla.Rows[j]["DIRENVIO"];
                            row["Campo19"] = "";
                            //VENTA O CREDITO
                            if (Convert.ToString(tabla.Rows[j]["MODALIDADPAGO"]) == "0")
                            {
                                // MODALIDADPAGO "0" puts the mark in Campo3; any other value puts
                                // it in Campo4.
                                row["Campo3"] = "X";
                                row["Campo4"] = "";
                            }
                            else
                            {
                                row["Campo3"] = "";
                                row["Campo4"] = "X";
                            }
                            DateTime fecha = Convert.ToDateTime(tabla.Rows[j]["FECHAVENTA"]);
                            int mes = fecha.Month;
                            // The date is spelled out. For example, day 5 of month 3 becomes "5 DE
                            // ", then textomes for month 3 in upper case, then " DE " and the
                            // year.
                            row["Campo5"] = fecha.Day + " DE " + textomes(ref mes).ToUpper() + " DE " + fecha.Year;
                            row["Campo6"] = tabla.Rows[j]["CLIENTE"] + " ( " + tabla.Rows[j]["NUMCLIENTE"] + " )";
                            // An empty RUC falls back to the client's NUMCEDULA.
                            if (Convert.ToString(tabla.Rows[j]["RUC"]) == "") row["Campo7"] = tabla.Rows[j]["NUMCEDULA"];
                            else
                                row["Campo7"] = tabla.Rows[j]["RUC"];
                            row["Numero1"] = tabla.Rows[j]["CANTIDADVENTA"];
                            row["Campo17"] = tabla.Rows[j]["CODIGOBARRA"];
                            String desmedida;
                            desmedida = Convert.ToString(tabla.Rows[j]["DESMEDIDA"]);
                            if (desmedida.Trim().Length >= 3) desmedida = desmedida.Substring(0, 3);
                            else
                                desmedida = desmedida.Substring(0, desmedida.Trim().Length);
                            if (desmedida.Trim().Length <= 2) row["Campo8"] = tabla.Rows[j]["DESPRODUCTO"];
                            else
                                row["Campo8"] = tabla.Rows[j]["DESPRODUCTO"];
                            row["Numero2"] = tabla.Rows[j]["PRECIOVENTABRUTO"];
                            monto = Convert.ToDecimal(tabla.Rows[j]["PRECIOVENTABRUTO"]);
                            cantidad = Convert.ToDecimal(tabla.Rows[j]["CANTIDADVENTA"]);
                            // totalven accumulates the gross price times quantity of every line,
                            // before any discount.
                            totalven += (monto * cantidad);
                            desc = Convert.ToDecimal(tabla.Rows[j]["DESC"]);

                            // Rate 0 fills the exempt column Numero3 and adds to descexenta. Rate
                            // 5 fills Numero4, and rate 10 fills Numero5. Each line's discount is
                            // price * percent * quantity / 100; for example 1000 * 10 * 2 / 100 =
                            // 200.
                            if (Convert.ToDecimal(tabla.Rows[j]["IVA"]) == 0)
                            {
                                importe = monto * cantidad;
                                row["Numero3"] = Math.Round(importe, candecimales);
                                row["Numero4"] = 0;
                                row["Numero5"] = 0;
                                descexenta += ((monto * desc * cantidad) / 100);
                            }
                            else
                            {
                                row["Numero3"] = 0;
                                switch (Convert.ToDecimal(tabla.Rows[j]["IVA"]))
                                {
                                    case 5:
                                        importe = monto * cantidad;
                                        row["Numero4"] = Math.Round(importe, candecimales);
                                        row["Numero5"] = 0;
                                        grav5 += (monto * cantidad);
                                        ifresultado += (monto * desc * cantidad) / 100;
                                        break;
                                    case 10:
                                        row["Numero4"] = 0;
                                        importe = monto * cantidad;
                                        row["Numero5"] = Math.Round(importe, candecimales);
                                        // Only the 10% subtotal rounds each line to candecimales
                                        // before adding it; grav5 keeps the unrounded products.
                                        grav10 += (Math.Round(monto * cantidad, candecimales));
                                        desciva10 += (monto * desc * cantidad) / 100;
                                        break;
                                }
                            }
                            ds.Tables["Detalle"].Rows.Add(row);
                        }
                        else
                        {
                            // Without detail rows, the same subtotals and discount sums are built,
                            // but no row is written.
                            monto = Convert.ToDecimal(tabla.Rows[j]["PRECIOVENTABRUTO"]);
                            cantidad = Convert.ToDecimal(tabla.Rows[j]["CANTIDADVENTA"]);
                            totalven += (monto * cantidad);
                            desc = Convert.ToDecimal(tabla.Rows[j]["DESC"]);
                            if (Convert.ToDecimal(tabla.Rows[j]["IVA"]) == 0) descexenta += ((monto * desc * cantidad) / 100);
                            else
                            {
                                switch (Convert.ToDecimal(tabla.Rows[j]["IVA"]))
                                {
                                    case 5:
                                        grav5 += (monto * cantidad);
                                        ifresultado += (monto * desc * cantidad) / 100;
                                        break;
                                    case 10:
                                        grav10 += (Math.Round(monto * cantidad, candecimales));
                                        desciva10 += (monto * desc * cantidad) / 100;
                                        break;
                                }
                            }


                        }
                        // These sale-level columns are identical on every row, so each iteration
                        // overwrites them with the same values.
                        desc = Convert.ToDecimal(tabla.Rows[j]["PORCENTAJEDESCUENTO"]);
                        totalexenta = Convert.ToDecimal(tabla.Rows[j]["TOTALEXENTA"]);
                        totalgravado = Convert.ToDecimal(tabla.Rows[j]["TOTALGRAVADA"]);
                        tiva = Convert.ToDecimal(tabla.Rows[j]["TOTALIVA"]);
                        descuento = Convert.ToDecimal(tabla.Rows[j]["TOTALDESCUENTO"]);
                        // Conversion.Val reads the leading number from TIPOVENTA, and the result
                        // is rounded to a long.
                        tipoventa = Convert.ToInt64(Math.Round(Conversion.Val(tabla.Rows[j]["TIPOVENTA"])));
                    }

                    // Writes one summary line with quantity 1 and a fixed description in place of
                    // the product lines. If the sale returned no rows, tabla.Rows[0] throws, and
                    // the catch handles it.
                    if (!detalle)
                    {
                        row = ds.Tables["Detalle"].NewRow();
                        row["Campo1"] = i;
                        row["Campo2"] = tabla.Rows[0]["NUMERO"];
                        if (Convert.ToString(tabla.Rows[0]["MODALIDADPAGO"]) == "0")
                        {
                            row["Campo3"] = "XXX";
                            row["Campo4"] = "";
                        }
                        else
                        {
                            row["Campo3"] = "";
                            row["Campo4"] = "XXX";
                        }
                        DateTime fecha = Convert.ToDateTime(tabla.Rows[0]["FECHAVENTA"]);
                        int mes = fecha.Month;
                        row["Campo5"] = fecha.Day + " DE " + textomes(ref mes).ToUpper() + " DE " + fecha.Year;
                        row["Campo6"] = tabla.Rows[0]["CLIENTE"] + " ( " + tabla.Rows[0]["NUMCLIENTE"] + " )";
                        if (Convert.ToString(tabla.Rows[0]["RUC"]) == "") row["Campo7"] = tabla.Rows[0]["NUMCEDULA"];
                        else
                            row["Campo7"] = tabla.Rows[0]["RUC"];
                        row["Numero1"] = 1;
                        row["Campo8"] = "CONSUMISIÓN DE ALIMENTOS";
                        ds.Tables["Detalle"].Rows.Add(row);
                    }
                    // Example: gross 11000, descuento 1000, tiva 1000. With tipoventa 0 the total
                    // is 11000; with any other value it is 10000.
                    if (tipoventa == 0) totalven = totalven - descuento + tiva; else totalven = totalven - descuento;

                    // The subtotal and discount rows are written only when the sale's
                    // TOTALDESCUENTO is nonzero.
                    if (descuento != 0)
                    {
                        //SUB TOTAL
                        row = ds.Tables["Detalle"].NewRow();
                        row["Campo1"] = i;
                        row["Campo8"] = "SUB TOTALES SIN DESCUENTO";
                        // The exempt subtotal uses the stored TOTALEXENTA, while the taxed
                        // subtotals use the amounts accumulated from the lines.
                        row["Numero3"] = totalexenta;
                        row["Numero4"] = Math.Round(grav5, candecimales);
                        row["Numero5"] = Math.Round(grav10, candecimales);
                        ds.Tables["Detalle"].Rows.Add(row);

                        //DESCUENTO
                        row = ds.Tables["Detalle"].NewRow();
                        row["Campo1"] = i;

                        // A positive sale-level percent is applied to each subtotal; for example,
                        // grav10 50000 at 10 gives desc10 5000. Otherwise the per-line discount
                        // sums gathered in the loop are used.
                        if (desc > 0)
                        {
                            row["Campo8"] = "DESCUENTO " + Math.Round(desc, candecimales) + " %";
                            descimporte = Math.Round((totalexenta * desc) / 100, candecimales);
                            if (grav5 > 0)
                                desc5 = Math.Round((grav5 * desc) / 100, candecimales);
                            if (grav10 > 0)
                                desc10 = Math.Round((grav10 * desc) / 100, candecimales);
                        }
                        else
                        {
                            row["Campo8"] = "DESCUENTO ";
                            descimporte = Math.Round(descexenta, candecimales);
                            desc5 = Math.Round(ifresultado, candecimales);
                            desc10 = Math.Round(desciva10, candecimales);
                        }

                        row["Numero3"] = descimporte;
                        row["Numero4"] = desc5;
                        row["Numero5"] = desc10;

                        ds.Tables["Detalle"].Rows.Add(row);
                    }

                    // monto is reused here as the number of blank filler rows. With detail and no
                    // discount, the printed lines are padded up to 4, so 2 lines get 2 blanks. A
                    // count of zero or less adds no row. Without detail, the count is fixed at 4
                    // or 1.
                    if (detalle)
                    {
                        if (descuento == 0)
                            monto = 4 - tabla.Rows.Count;
                        else
                            monto = 1 - tabla.Rows.Count;
                    }
                    else
                    {
                        if (descuento == 0)
                            monto = 4;
                        else
                            monto = 1;
                    }

                    for (int j = 1; j <= monto; j++)
                    {
                        row = ds.Tables["Detalle"].NewRow();
                        row["Campo1"] = i;
                        row["Campo8"] = "";
                        ds.Tables["Detalle"].Rows.Add(row);
                    }

                    row = ds.Tables["Detalle"].NewRow();

                    // totalfactura is the stored sale total. Any gap between it and totalven is
                    // moved into grav5, or into grav10 when there is no 5% amount. Example: stored
                    // 10050 against computed 10000 adds 50 to grav5. If both subtotals are zero,
                    // the gap is dropped.
                    totalfactura = totalexenta + totalgravado + tiva - descuento;

                    if (totalfactura > totalven)
                    {
                        ifresultado = ((totalexenta + totalgravado + tiva) - descuento) - totalven;
                        if (grav5 > 0)
                            grav5 += ifresultado;
                        else if (grav10 > 0)
                            grav10 += ifresultado;
                    }
                    else
                    {
                        if (totalfactura < totalven)
                        {
                            ifresultado = totalven - ((totalexenta + totalgravado + tiva) - descuento);
                            if (grav5 > 0)
                                grav5 -= ifresultado;
                            else if (grav10 > 0)
                                grav10 -= ifresultado;
                        }
                    }

                    // From here on, monto is the stored sale total; it is printed in Numero9 and
                    // spelled out in Campo9.
                    monto = (totalexenta + totalgravado + tiva) - descuento;

                    row["Campo1"] = i;
                    row["Campo8"] = "PIE";
                    // descimporte, desc5 and desc10 are still 0 when the discount block did not
                    // run, so the footer then shows the full subtotals.
                    row["Numero6"] = Math.Round(totalexenta - descimporte, candecimales);
                    row["Numero7"] = Math.Round(grav5 - desc5, candecimales);
                    row["Numero8"] = Math.Round(grav10 - desc10, candecimales);
                    row["Numero9"] = Math.Round(monto, candecimales);
                    // Extracts the IVA contained in a tax-inclusive amount, computed in double.
                    // For example, 10500 / 1.05 * 5 / 100 = 500, and 11000 / 1.1 * 10 / 100 =
                    // 1000.
                    decimal iva5 = Convert.ToDecimal(Math.Round(Convert.ToDouble(grav5 - desc5) / 1.05 * 5 / 100, candecimales));
                    decimal iva10 = Convert.ToDecimal(Math.Round(Convert.ToDouble(grav10 - desc10) / 1.1 * 10 / 100, candecimales));
                    decimal diferencia;
                    // Forces the printed IVA to match the stored TOTALIVA. When both rates are
                    // present, the whole difference goes to iva5; for example, 500 + 1000 against
                    // 1501 makes iva5 501. When only one rate is present, that rate takes tiva
                    // outright.
                    if (iva5 > 0 & iva10 > 0)
                    {
                        decimal totaliva = iva5 + iva10;
                        if (totaliva > tiva)
                        {
                            diferencia = (iva5 + iva10) - tiva;
                            iva5 -= diferencia;
                        }
                        else if (totaliva < tiva)
                        {
                            diferencia = tiva - (iva5 + iva10);
                            iva5 += diferencia;
                        }
                    }
                    else if (iva5 > 0 & iva10 == 0)
                        iva5 = tiva;
                    else if (iva5 == 0 & iva10 > 0)
                        iva10 = tiva;
                    row["Numero10"] = iva5;
                    row["Numero11"] = iva10;
                    row["Numero12"] = tiva;

                    string moneda;
                    moneda = Convert.ToString(tabla.Rows[0]["DESMONEDA"]);

                    // The spelled-out amount is followed by a run of dashes.
                    row["Campo9"] = Funcion.Funcion.NumeroaLetras(Math.Round(monto, candecimales)) + "----------";

                    // presupuestos is printed in the footer's Campo10.
                    row["Campo10"] = presupuestos;
                    ds.Tables["Detalle"].Rows.Add(row);
                }
            }
            catch (Exception ex)
            {
                // An error is shown to the user and not rethrown, so the caller still receives ds.
                Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly, null);
            }
            finally
            {
                // Runs on success and on error, so the connection opened by ser.Abrir is always
                // handed back to ser.Cerrar.
                ser.Cerrar(ref sqlc);
            }
            return ds;

        }


        /// <summary>
        /// Lists the price list types of company empCodigo. Each row shows its currency, its base
        /// list name, its percentage and its rounding. The left joins keep a list that has no
        /// currency or no base list, leaving those fields null. TITULO goes into the header and
        /// defaults to empty.
        /// </summary>
        public DataSet InfTIpoListaPrecio(byte tipo, string TITULO = "")
        {
            ds.Clear();
            sql = "";
            sql = "SELECT REPLICATE('0',5-LEN(RTRIM(T.NUMLISTA)))+LTRIM(RTRIM(T.NUMLISTA)) AS NUMERO, " +
                 "RTRIM(T.NUMLISTA) AS CODIGO, RTRIM(T.DESLISTA) AS DESCRIPCION," +
                 "RTRIM(M.DESMONEDA) AS DESMONEDA, RTRIM(T1.DESLISTA)AS DESLISTA1,T.REDONDEO,T.PORCENTAJE " +
                 " FROM TIPOLISTA T LEFT OUTER JOIN MONEDA M ON T.CODMONEDA=M.CODMONEDA " +
                 " LEFT OUTER JOIN TIPOLISTA T1 ON T.CODLISTABASE=T1.CODLISTA WHERE T.CODEMPRESA = " + empCodigo +
                 " ORDER BY ";
            // tipo 1 sorts by NUMERO, the code left-padded with zeros to five characters, so "12"
            // becomes "00012" and sorts after "00002". Any other value sorts by the plain text
            // CODIGO, where "12" comes before "2".
            if (tipo == 1)
                sql += " NUMERO";
            else
            {
                sql += " CODIGO";
            }

            try
            {
                ds.ReadXml(direccion);
                ser.Abrir(ref sqlc);
                cmd.Connection = sqlc;
                cmd.CommandText = sql;
                // Rows are copied one at a time from the reader into Detalle, in the order set by
                // the query.
                dr = cmd.ExecuteReader();
                while (dr.Read())
                {
                    row = ds.Tables["Detalle"].NewRow();
                    row["Campo1"] = dr["CODIGO"];
                    row["Campo2"] = dr["DESCRIPCION"];
                    row["Campo4"] = dr["DESMONEDA"];
                    row["Campo5"] = dr["DESLISTA1"];
                    row["Numero1"] = dr["PORCENTAJE"];
                    row["Numero2"] = dr["REDONDEO"];
                    ds.Tables["Detalle"].Rows.Add(row);
                }

                // The header row is added after the detail rows and holds the company description
                // and TITULO.
                row = ds.Tables["Cabecera"].NewRow();
                row["Campo1"] = empDescripcion;
                row["Campo2"] = TITULO;
                ds.Tables["Cabecera"].Rows.Add(row);
            }
            catch (Exception ex)
            {
                Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly, null);

            }
            finally
            {
                ser.Cerrar(ref sqlc);
            }

            return ds;
        }

        /// <summary>
        /// Lists the price priorities of company empCodigo, with code, description and ORDEN in
        /// Numero1. The header carries only the company description.
        /// </summary>
        public DataSet infPrecioPrioridad(byte tipo)
        {
            ds.Clear();
            sql = "";
            sql = " SELECT REPLICATE('0',5-LEN(RTRIM(NUMPRIORIDAD)))+LTRIM(RTRIM(NUMPRIORIDAD)) AS ORDENPRIORIDAD, " +
                 " RTRIM(NUMPRIORIDAD) NUMPRIORIDAD, RTRIM(DESPRIORIDAD) AS DESPRIORIDAD, " +
                 " ORDEN FROM PRECIOPRIORIDAD " +
                 " WHERE CODEMPRESA = " + empCodigo + " " +
                 " ORDER BY ";
            // As with the price lists, tipo 1 sorts by the zero-padded ORDENPRIORIDAD, so numeric
            // codes sort by value; any other value sorts by the code as text.
            if (tipo == 1)
                sql += " ORDENPRIORIDAD";
            else
            {
                sql += " NUMPRIORIDAD";
            }

            try
            {
                ds.ReadXml(direccion);
                ser.Abrir(ref sqlc);
                cmd.Connection = sqlc;
                cmd.CommandText = sql;
                dr = cmd.ExecuteReader();
                while (dr.Read())
                {
                    row = ds.Tables["Detalle"].NewRow();
                    row["Campo1"] = dr["NUMPRIORIDAD"];
                    row["Campo2"] = dr["DESPRIORIDAD"];
                    row["Numero1"] = dr["ORDEN"];
                    ds.Tables["Detalle"].Rows.Add(row);
                }

                row = ds.Tables["Cabecera"].NewRow();
                row["Campo1"] = empDescripcion;
                ds.Tables["Cabecera"].Rows.Add(row);
            }
            catch (Exception ex)
            {
                // Errors are shown and swallowed; ds is returned with any rows already added.
                Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly, null);

            }
            finally
            {
                ser.Cerrar(ref sqlc);
            }

            return ds;
        }
    }
}
