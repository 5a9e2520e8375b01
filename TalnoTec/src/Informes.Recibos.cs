/*
 * Builds the data for two printed forms, a customer payment receipt and a cash-income receipt.
 * Each print method clears the shared DataSet ds, reloads it from the XML file at direccion, runs
 * one SQL query over the connection that ser opens, and turns each result row into a row of the
 * Detalle table. The payment receipt also calls RetornaVentasCobradas for each row to describe the
 * sales paid, and both print methods use textomes for the month name. The fields sql, cmd, da, row
 * and sqlc are shared by every method here, so each query must be filled before another method
 * reuses them.
 */
using System;
using System.Windows.Forms;
using System.Data;
using System.Data.SqlClient;

namespace TalnoTec
{
    public partial class Informes
    {
        /// <summary>
        /// The query joins three branches by payment-type code. 'EFE' gives one row per banknote
        /// line of the payment's breakdown, with MONTO = quantity × note value (3 notes of 50000
        /// give MONTO 150000, VALORBILLETE 50000). If no breakdown exists, the outer joins leave
        /// nulls and ISNULL falls back to the payment amount. Codes other than 'EFE' and 'CHE' take
        /// their amount from DEFINIDOS. 'CHE' reads CHEQUERECIBIDO and BANCO through inner joins,
        /// so a cheque payment without a cheque record yields no row. The final ORDER BY sorts the
        /// whole union.
        /// </summary>
        public DataSet impRecibo(long codCobranza)
        {
            ds.Clear();
            sql = "";
            // codCobranza is a long, so it is written into each of the three WHERE clauses as
            // plain digits.
            sql = " SELECT C.CODCOBRANZA, C.CODMONEDA, C.CODFORCOBRO, "
                + " RTRIM(TC.DESCOMPROBANTE) AS DESTIPOCOMPRO, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(C.NUMCOMPROBANTE) AS NUMERO, "
                + " RTRIM(U.DESUSUARIO) AS USUARIO, "
                + " CONVERT(VARCHAR(10), C.FECHACOBRO, 103) AS FECHACOBRO, "
                + " LTRIM(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE, RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, "
                + " RTRIM(CL.RUC) AS RUC, RTRIM(CL.NUMCEDULA) AS NUMCEDULA, "
                + " C.IMPORTERECIBO, "
                + " RTRIM(TF.DESFORCOBRO) AS DESFORCOBRO, C.IMPORTECOBRO, "
                + " ISNULL(RTRIM(B.DESBILLETE), RTRIM(TF.DESFORCOBRO)) AS CHEQUE, '' AS BANCO, '' AS VENCIMIENTO, "
                + " ISNULL((DBDD.CANTIDAD * DBDD.IMPORTE), C.IMPORTECOBRO) AS MONTO, ISNULL(DBDD.IMPORTE, 0) AS VALORBILLETE "
                + " FROM COBRANZAS C INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = C.CODCOMPROBANTE "
                + " INNER JOIN CLIENTES CL ON CL.CODCLIENTE = C.CODCLIENTE "
                + " INNER JOIN USUARIO U ON U.CODUSUARIO = C.CODUSUARIO "
                + " AND U.CODEMPRESA = C.CODEMPRESA "
                + " INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = C.CODFORCOBRO "
                + " LEFT OUTER JOIN DESGLOSEBILLETE DB ON DB.CODCOBRANZA = C.CODCOBRANZA "
                + " AND DB.MON_CODMONEDA = C.MON_CODMONEDA "
                + " AND DB.CODFORCOBRO = C.CODFORCOBRO "
                + " LEFT OUTER JOIN DESGLOSEBILLETEDETALLE DBD ON DBD.CODDESGLOSE = DB.CODDESGLOSE "
                + " LEFT OUTER JOIN DESGLOSEBILLETEDET DBDD ON DBDD.CODDESGLOSE = DBD.CODDESGLOSE "
                + " AND DBDD.CODMONEDA = DBD.CODMONEDA "
                + " LEFT OUTER JOIN BILLETES B ON DBDD.CODBILLETE = B.CODBILLETE "
                + " WHERE TF.NUMFORCOBRO = 'EFE' AND C.CODCOBRANZA = " + codCobranza
                + " UNION ALL "
                + " SELECT C.CODCOBRANZA, C.CODMONEDA, C.CODFORCOBRO, "
                + " RTRIM(TC.DESCOMPROBANTE) AS DESTIPOCOMPRO, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(C.NUMCOMPROBANTE) AS NUMERO, "
                + " RTRIM(U.DESUSUARIO) AS USUARIO, "
                + " CONVERT(VARCHAR(10), C.FECHACOBRO, 103) AS FECHACOBRO, "
                + " LTRIM(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE, RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, "
                + " RTRIM(CL.RUC) AS RUC, RTRIM(CL.NUMCEDULA) AS NUMCEDULA, "
                + " C.IMPORTERECIBO, "
                + " RTRIM(TF.DESFORCOBRO) AS DESFORCOBRO, C.IMPORTECOBRO, "
                + " UPPER(RTRIM(D.DESDEFINIDO)) AS CHEQUE, RTRIM(TF.DESFORCOBRO) AS BANCO, '' AS VENCIMIENTO, "
                + " D.IMPORTE AS MONTO, 0 AS VALORBILLETE "
                + " FROM COBRANZAS C INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = C.CODCOMPROBANTE "
                + " INNER JOIN CLIENTES CL ON CL.CODCLIENTE = C.CODCLIENTE "
                + " INNER JOIN USUARIO U ON U.CODUSUARIO = C.CODUSUARIO "
                + " AND U.CODEMPRESA = C.CODEMPRESA "
                + " INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = C.CODFORCOBRO "
                + " LEFT OUTER JOIN DEFINIDOS D ON D.CODCOBRANZA = C.CODCOBRANZA "
                + " AND D.CODFORCOBRO = C.CODFORCOBRO "
                + " AND D.CODMONEDA = C.CODMONEDA "
                + " WHERE TF.NUMFORCOBRO NOT IN ('EFE', 'CHE') AND C.CODCOBRANZA = " + codCobranza
                + " UNION ALL "
                + " SELECT C.CODCOBRANZA, C.CODMONEDA, C.CODFORCOBRO, "
                + " RTRIM(TC.DESCOMPROBANTE) AS DESTIPOCOMPRO, RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(C.NUMCOMPROBANTE) AS NUMERO, "
                + " RTRIM(U.DESUSUARIO) AS USUARIO, "
                + " CONVERT(VARCHAR(10), C.FECHACOBRO, 103) AS FECHACOBRO, "
                + " LTRIM(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CLIENTE, RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, "
                + " RTRIM(CL.RUC) AS RUC, RTRIM(CL.NUMCEDULA) AS NUMCEDULA, "
                + " C.IMPORTERECIBO, "
                + " RTRIM(TF.DESFORCOBRO) AS DESFORCOBRO, C.IMPORTECOBRO, "
                + " RTRIM(CR.NUMCHEQUE) AS CHEQUE, RTRIM(B.DESBANCO) AS BANCO, CONVERT(VARCHAR(10), CR.FECHAVCTO, 103) AS VENCIMIENTO, "
                + " CR.IMPORTE AS MONTO, 0 AS VALORBILLETE "
                + " FROM COBRANZAS C INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = C.CODCOMPROBANTE "
                + " INNER JOIN CLIENTES CL ON CL.CODCLIENTE = C.CODCLIENTE "
                + " INNER JOIN USUARIO U ON U.CODUSUARIO = C.CODUSUARIO "
                + " AND U.CODEMPRESA = C.CODEMPRESA "
                + " INNER JOIN TIPOFORMACOBRO TF ON TF.CODFORCOBRO = C.CODFORCOBRO "
                + " INNER JOIN CHEQUERECIBIDO CR ON CR.CODCOBRANZA = C.CODCOBRANZA "
                + " AND CR.COB_CODMONEDA = C.CODMONEDA "
                + " AND CR.CODFORCOBRO = C.CODFORCOBRO "
                + " INNER JOIN BANCO B ON B.CODBANCO = CR.CODBANCO "
                + " WHERE TF.NUMFORCOBRO = 'CHE' AND C.CODCOBRANZA = " + codCobranza + " ORDER BY DESFORCOBRO, VALORBILLETE DESC, CHEQUE, BANCO, VENCIMIENTO ";
            try
            {
                // ds.Clear above drops rows left by an earlier call. The file read here must
                // define a Detalle table with the Campo and Numero9 columns set below. Otherwise
                // the loop throws and only the message box is shown.
                ds.ReadXml(direccion);
                ser.Abrir(ref sqlc);
                cmd.Connection = sqlc;
                cmd.CommandText = sql;
                DataTable TablaCobranzas = new DataTable("RECIBO");
                da = new SqlDataAdapter(cmd);
                da.Fill(TablaCobranzas);
                DataTable TablaDescrip = new DataTable();
                // Every result row adds one Detalle row carrying the same receipt-level fields.
                // The per-line columns MONTO, CHEQUE, BANCO and VENCIMIENTO are not copied, so a
                // receipt paid with several notes or cheques gives several matching rows.
                for (Int32 j = 0; j <= TablaCobranzas.Rows.Count - 1; j++)
                {
                    row = ds.Tables["Detalle"].NewRow();
                    row["Campo1"] = 1;
                    row["Campo2"] = "( " + TablaCobranzas.Rows[j]["NUMERO"] + " )";
                    row["Campo10"] = "( OPERADOR :" + TablaCobranzas.Rows[j]["USUARIO"] + " )";
                    DateTime vFecha = Convert.ToDateTime(TablaCobranzas.Rows[j]["FECHACOBRO"]);
                    Int32 vMes = vFecha.Month;
                    // FECHACOBRO arrives as text in dd/mm/yyyy form (style 103) and is parsed with
                    // the current culture. A culture that reads month first swaps day and month or
                    // fails. The year is printed with its last two digits, e.g. "24" for 2024.
                    // The space runs place day, month and year on the preprinted form.
                    row["Campo5"] = vFecha.Day + "                        " + textomes(ref vMes).ToUpper() + "                       " + vFecha.ToString("yy");
                    row["Campo6"] = TablaCobranzas.Rows[j]["CLIENTE"] + " ( " + TablaCobranzas.Rows[j]["NUMCLIENTE"] + " )";
                    // NumeroaLetras writes the receipt total in words for the printed line.
                    // Numero9 keeps the numeric value of the same total.
                    row["Campo9"] = Funcion.Funcion.NumeroaLetras(Convert.ToDecimal(TablaCobranzas.Rows[j]["IMPORTERECIBO"])) + ".------";
                    row["Numero9"] = TablaCobranzas.Rows[j]["IMPORTERECIBO"];
                    TablaDescrip.Rows.Clear();
                    // RetornaVentasCobradas reuses cmd, da and sql and closes sqlc in its own
                    // finally. This works only because TablaCobranzas is already filled before the
                    // loop starts.
                    TablaDescrip = RetornaVentasCobradas(Convert.ToString(TablaCobranzas.Rows[j]["CODCOBRANZA"]));
                    string vDescripcion = "";
                    // The first sale gives "COBRO <comprobante> <mm/yyyy>", and each later sale
                    // appends ", <mm/yyyy>". Two sales therefore print the type once, followed by
                    // two month/year values in date order.
                    for (Int32 i = 0; i <= TablaDescrip.Rows.Count - 1; i++)
                    {
                        if (i == 0)
                            vDescripcion = "COBRO " + TablaDescrip.Rows[i]["DESCOMPROBANTE"] + " " + TablaDescrip.Rows[i]["FECHAVENTA"];
                        else
                        {
                            vDescripcion = vDescripcion + ", " + TablaDescrip.Rows[i]["FECHAVENTA"];
                        }
                    }
                    // An empty list, meaning no linked sale or a failed lookup that returned an
                    // empty table, prints the advance-payment text instead.
                    if (vDescripcion != "")
                        row["Campo4"] = vDescripcion;
                    else
                    {
                        row["Campo4"] = "COBRO ANTICIPADO ";
                    }
                    ds.Tables["Detalle"].Rows.Add(row);
                }
            }
            catch (Exception e)
            {
                // On any error the message is shown and ds is still returned, holding whatever
                // Detalle rows were added before the failure. The finally block closes the
                // connection in both cases.
                MessageBox.Show(e.ToString());
            }
            finally
            { ser.Cerrar(ref sqlc); }
            return ds;
        }

        /// <summary>
        /// The query reads a single cash-income record by its id. Because of the inner join on
        /// TIPOEGRESO, a record without a matching type returns no row, and Detalle is left empty.
        /// ISNULL turns a missing observation into an empty string and a missing amount into 0, so
        /// NumeroaLetras then receives 0.
        /// </summary>
        public DataSet impCajaIngresos(long codIngreso)
        {
            ds.Clear();
            sql = "";
            sql = " SELECT CONVERT(VARCHAR(10), CI.FECINGRESO, 103) AS FECHACOBRO, "
                + " ISNULL(RTRIM(CI.OBSERVACION),'') AS OBSERVACION, ISNULL(CI.IMPORTE,0) AS IMPORTE, "
                + " ISNULL(RTRIM(TE.DESTIPOEGRESO),'') AS CONCEPTO "
                + " FROM CAJAINGRESOS CI "
                + " INNER JOIN TIPOEGRESO TE ON CI.CODTIPOEGRESO = TE.CODTIPOEGRESO "
                + " WHERE CI.CODINGRESO = " + codIngreso + " ";
            try
            {
                ds.ReadXml(direccion);
                ser.Abrir(ref sqlc);
                cmd.Connection = sqlc;
                cmd.CommandText = sql;
                DataTable TablaCobranzas = new DataTable("RECIBO");
                da = new SqlDataAdapter(cmd);
                da.Fill(TablaCobranzas);
                DataTable TablaDescrip = new DataTable();
                for (Int32 j = 0; j <= TablaCobranzas.Rows.Count - 1; j++)
                {
                    row = ds.Tables["Detalle"].NewRow();
                    row["Campo1"] = 1;
                    DateTime vFecha = Convert.ToDateTime(TablaCobranzas.Rows[j]["FECHACOBRO"]);
                    Int32 vMes = vFecha.Month;
                    // This uses the same date layout as the payment receipt: day, month name and
                    // two-digit year.
                    row["Campo5"] = vFecha.Day + "                        " + textomes(ref vMes).ToUpper() + "                       " + vFecha.ToString("yy");
                    // Campo6 carries the observation text here, where the payment receipt puts the
                    // customer name.
                    row["Campo6"] = TablaCobranzas.Rows[j]["OBSERVACION"];
                    row["Campo9"] = Funcion.Funcion.NumeroaLetras(Convert.ToDecimal(TablaCobranzas.Rows[j]["IMPORTE"])) + ".------";
                    row["Numero9"] = TablaCobranzas.Rows[j]["IMPORTE"];
                    row["Campo4"] = TablaCobranzas.Rows[j]["CONCEPTO"];
                    ds.Tables["Detalle"].Rows.Add(row);
                }
            }
            catch (Exception e)
            {
                MessageBox.Show(e.ToString());
            }
            finally
            { ser.Cerrar(ref sqlc); }
            return ds;
        }

        /// <summary>
        /// Finds the sales linked to a payment through FACTURAAFECTADA and returns each sale's
        /// comprobante description with its month and year, ordered by sale date. SUBSTRING from
        /// position 4 for 7 characters cuts "dd/mm/yyyy" down to "mm/yyyy". Unlike the print
        /// methods, it neither reads the XML file nor touches ds.
        /// </summary>
        public DataTable RetornaVentasCobradas(string CodCobranza)
        {
            DataTable tabla = new DataTable();
            sql = "";
            sql = " SELECT ISNULL(SUBSTRING(CONVERT(VARCHAR(10), V.FECHAVENTA, 103),4,7),'') AS FECHAVENTA, "
                + " ISNULL(RTRIM(TC.DESCOMPROBANTE),'') AS DESCOMPROBANTE "
                + " FROM VENTAS V INNER JOIN TIPOCOMPROBANTE TC ON TC.CODCOMPROBANTE = V.CODCOMPROBANTE "
                + " INNER JOIN FACTURAAFECTADA FA ON FA.CODVENTA = V.CODVENTA "
                + " WHERE CODCOBRANZA = @CodCobranza"
                + " ORDER BY CAST(V.FECHAVENTA AS DATETIME) ";
            try
            {
                ser.Abrir(ref sqlc);
                cmd.Connection = sqlc;
                cmd.CommandText = sql;
                cmd.Parameters.Clear();
                // The id is bound as a parameter. A null string becomes DBNull, which makes the
                // equality test match no rows, so an empty table comes back.
                cmd.Parameters.AddWithValue("@CodCobranza", (object)CodCobranza ?? DBNull.Value);
                da = new SqlDataAdapter(cmd);
                da.Fill(tabla);
            }
            catch (Exception e)
            { MessageBox.Show(e.ToString()); }
            finally
            {
                // Parameters are cleared both before and after the call. This keeps @CodCobranza
                // from carrying over into the next command that reuses cmd, including one that
                // fails.
                cmd.Parameters.Clear();
                ser.Cerrar(ref sqlc);
            }
            // If an error occurred, the message has already been shown and the table returned is
            // empty. That empty table makes impRecibo print the advance-payment text.
            return tabla;
        }

        /// <summary>
        /// Maps a month number from 1 to 12 to its Spanish name through a 13-slot array whose slot
        /// 0 is left null. Callers pass DateTime.Month, which always lies in 1 to 12. Index 0 would
        /// return null, and the callers' ToUpper call would then throw. Any other value outside the
        /// array's range throws an index exception. The mes argument is read but never changed.
        /// </summary>
        public string textomes(ref Int32 mes)
        {
            String[] meses = new String[13];
            meses[1] = "Enero";
            meses[2] = "Febrero";
            meses[3] = "Marzo";
            meses[4] = "Abril";
            meses[5] = "Mayo";
            meses[6] = "Junio";
            meses[7] = "Julio";
            meses[8] = "Agosto";
            meses[9] = "Setiembre";
            meses[10] = "Octubre";
            meses[11] = "Noviembre";
            meses[12] = "Diciembre";
            return (meses[mes]);
        }
    }
}
