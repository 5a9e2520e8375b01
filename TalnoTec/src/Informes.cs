/*
 * Builds report DataSets for one company. Each public method clears the shared DataSet, reads the
 * report layout from the XML file at direccion, and runs one SQL query. It copies every result row
 * into the Detalle table, then adds a single Cabecera row holding the company name and the filter
 * values to print. An amount whose currency differs from codMoneda is shown as the row's
 * amount-times-rate divided by cotizacion, rounded to canDecimales. Any exception is shown in a
 * message box and the DataSet is still returned, possibly only partly filled.
 */
using System.Data.SqlClient;
using System.Data;

namespace TalnoTec
{

    public partial class Informes
    {
        // The state every report shares: one report runs at a time on an instance. Each report
        // clears ds, loads the layout (Cabecera and Detalle tables) from direccion and fills it.
        private DataSet ds = new DataSet();
        /// <summary>
        /// Holds the text of whichever query is about to run. In infDiarioCaja it is overwritten by
        /// the balance queries while the main reader is already open, which is harmless because the
        /// main command took its text before the loop.
        /// </summary>
        private string sql;
        private string direccion;
        /// <summary>
        /// Every use of sqlc and sqlc1 is preceded by ser.Abrir, and a finally block calls
        /// ser.Cerrar.
        /// </summary>
        private BD.ABD ser = new BD.ABD();
        /// <summary>
        /// sqlc carries the main reader, and sqlc1 runs the nested balance queries of
        /// infDiarioCaja. A SqlConnection cannot run a second command while a reader is open on it,
        /// so the main reader needs a connection of its own.
        /// </summary>
        private SqlConnection sqlc = new SqlConnection(), sqlc1 = new SqlConnection();
        private SqlCommand cmd = new SqlCommand(), cmd1 = new SqlCommand();
        private SqlDataReader dr, dr1;
        private SqlDataAdapter da;
        /// <summary>
        /// Reused for every Detalle and Cabecera row built.
        /// </summary>
        private DataRow row;
        private long empCodigo;
        private string empDescripcion;

        /// <summary>The reports of company empCodigo, named empDescripcion on their headers,
        /// laid out by the report layout file at direccion.</summary>
        public Informes(long empCodigo, string empDescripcion, string direccion)
        {
            this.empCodigo = empCodigo;
            this.empDescripcion = empDescripcion;
            // ReadXml reads this path at the start of each report. The file must define Cabecera
            // and Detalle tables with the Campo and Numero columns written below, or the first
            // column access throws.
            this.direccion = direccion;
        }

        /// <summary>
        /// Sales invoices by branch and date. condiciones is appended right after the join
        /// conditions, so it must be empty or start with AND. The branch, date and TipoComprobante
        /// parameters are only printed on the header, and any real filtering must come through
        /// condiciones. Contado amounts go to Numero2; every other payment mode goes to Numero3.
        /// </summary>
        public DataSet infControlFacturas(string desdeSucursal, string hastaSucursal, string desdeFecha, string hastaFecha, long codMoneda, string moneda, string cotizacion, int canDecimales, string TipoComprobante, string condiciones)
        {
            ds.Clear();
            sql = "";
            // OBSERVACION is 'ANULADO' for ESTADO 1, or 'NO COBRADO' for a contado sale with no
            // CAJAFACTURASCOBRADAS row; otherwise it is the client's surname and name. IMPORTE is
            // in the sale's currency, and IMPORTEINFORME multiplies it by COTIZACION1. For
            // example, exenta 100, gravada 200, IVA 20 and discount 10 give 310, and at rate 7000
            // that becomes 2,170,000. FECHA is dd/mm/yyyy text, so the ORDER BY casts FECHAVENTA
            // to sort by date rather than by string.
            sql = "SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS SUCURSAL, CONVERT(VARCHAR(10), V.FECHAVENTA, 103) AS FECHA, " +
                "V.NUMVENTA AS NUMERO, CASE WHEN V.ESTADO = 1 THEN 'ANULADO' " +
                "WHEN V.CODVENTA NOT IN(SELECT CODVENTA FROM CAJAFACTURASCOBRADAS) AND V.MODALIDADPAGO = 0 THEN 'NO COBRADO' " +
                "ELSE RTRIM(CL.APELLIDO ) + ' ' + RTRIM(CL.NOMBRE) END AS OBSERVACION, CASE V.MODALIDADPAGO WHEN 0 THEN 'CONTADO' WHEN 1 THEN 'CREDITO' END AS MODALIDADPAGO, V.CODMONEDA, "+
                "(V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) AS IMPORTE, " +
                "((V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) * V.COTIZACION1) AS IMPORTEINFORME " +
                "FROM VENTAS V, SUCURSAL S, CLIENTES CL " +
                "WHERE V.CODSUCURSAL = S.CODSUCURSAL AND V.CODCLIENTE = CL.CODCLIENTE " + condiciones +
                " ORDER BY NUMSUCURSAL, CAST(V.FECHAVENTA AS DATETIME), NUMVENTA ";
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
                    row["Campo1"] = dr["NUMSUCURSAL"];
                    row["Campo2"] = dr["SUCURSAL"];
                    row["Campo3"] = dr["FECHA"];
                    row["Numero1"] = dr["NUMERO"];
                    row["Campo4"] = dr["OBSERVACION"];

                    // The comparison is binary (text compare off), so only the exact 'CONTADO'
                    // from the CASE matches.
                    if (Microsoft.VisualBasic.CompilerServices.Operators.ConditionalCompareObjectEqual(dr["MODALIDADPAGO"], "CONTADO", false)) {

                        // When the sale's currency matches codMoneda, IMPORTE is copied as is.
                        // Otherwise IMPORTEINFORME is divided by cotizacion, which must be numeric
                        // text. For example, 2,170,000 with cotizacion "7000" and canDecimales 2
                        // gives 310.
                        if (codMoneda == Microsoft.VisualBasic.CompilerServices.Conversions.ToLong(dr["CODMONEDA"]))
                            row["Numero2"] = dr["IMPORTE"];
                        else
                            row["Numero2"] = System.Math.Round(Microsoft.VisualBasic.CompilerServices.Conversions.ToDouble(Microsoft.VisualBasic.CompilerServices.Operators.DivideObject(dr["IMPORTEINFORME"], cotizacion)), canDecimales);
                    }
                    else {

                        if (codMoneda == Microsoft.VisualBasic.CompilerServices.Conversions.ToLong(dr["CODMONEDA"]))
                            row["Numero3"] = dr["IMPORTE"];
                        else
                            row["Numero3"] = System.Math.Round(Microsoft.VisualBasic.CompilerServices.Conversions.ToDouble(Microsoft.VisualBasic.CompilerServices.Operators.DivideObject(dr["IMPORTEINFORME"], cotizacion)), canDecimales);
                    
                    }

                    ds.Tables["Detalle"].Rows.Add(row);
                }


                // The header row is added after the loop, so it appears even when no sale matched.
                row = ds.Tables["Cabecera"].NewRow();
                row["Campo1"] = empDescripcion;
                row["Campo2"] = desdeSucursal;
                row["Campo3"] = hastaSucursal;
                row["Campo4"] = desdeFecha;
                row["Campo5"] = hastaFecha;
                row["Campo6"] = moneda;
                row["Campo7"] = TipoComprobante;
                row["Numero2"] = cotizacion;
                ds.Tables["Cabecera"].Rows.Add(row);
            }
            catch (System.Exception ex)
            {
                // Rows added before the failure stay in Detalle. A failure inside the loop also
                // skips the Cabecera row.
                Microsoft.VisualBasic.Interaction.MsgBox(ex.ToString());
            }
            finally
            {
                ser.Cerrar(ref sqlc);
            }
            
            // The same DataSet instance is returned by every call. The next report on this
            // instance clears it, including for callers still holding it.
            return ds;
        }

        /// <summary>
        /// Daily cash report per box. condicionesIngreso is appended to the three CAJAINGRESOS
        /// blocks (alias CI), and condicionesEgreso to the CAJAEGRESOS block (alias CE); each must
        /// be empty or start with AND. hora only decides whether the hour range is printed. With
        /// tipo 1, each date and box also gets SALDO REAL rows.
        /// </summary>
        public DataSet infDiarioCaja(string desdeCaja, string hastaCaja, string desdeFecha, string hastaFecha, string desdeHora, string hastaHora, bool hora, long codMoneda, string moneda, string cotizacion, int canDecimales, int tipo, string condicionesIngreso, string condicionesEgreso)
        {

            // These hold the FECHA and NUMCAJA of the last group whose balance rows were written.
            string fechaSql="", cajaSql="";
            ds.Clear();
            sql = "";
            
            // Four blocks are joined with UNION ALL, tagged by MOVIMIENTO: 1 for INGRESOS
            // (TIPOINGRESO 1), 2 for EGRESOS, 3 for FACTURAS COBRADAS (TIPOINGRESO 0, totalled per
            // payment form) and 4 for VUELTO. Each block groups by date, box, type and currency,
            // so every result row is a total. VUELTO is summed and negated; for example, change of
            // 50 and 30 gives IMPORTE -80. ORDEN 2 places VUELTO after the other movements of the
            // same date and box.
            sql =
            "/*INGRESOS*/ " +
            "SELECT MAX(1) AS MOVIMIENTO, MAX(1) AS ORDEN,  MAX(CONVERT(VARCHAR(10), CI.FECINGRESO, 103)) AS FECHA, MAX(CAST(CI.FECINGRESO AS DATETIME)) AS FECHAORDEN, MAX(CAST(CI.FECGRA AS DATETIME)) AS HORAORDEN, " +
            "MAX(C.NUMCAJA) AS NUMCAJA, MAX(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, MAX(RTRIM(TE.NUMTIPOEGRESO)) AS TIPO , MAX(RTRIM(TE.DESTIPOEGRESO)) AS CONCEPTO, MAX(CI.CODMONEDA) AS CODMONEDA, " +
            "MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, SUM(CI.IMPORTE) AS IMPORTE, SUM(CI.IMPORTE * CI.COTIZACION1) AS IMPORTEINFORME " +
            "FROM CAJAINGRESOS CI, CAJA C, TIPOEGRESO TE, MONEDA M, COBRADOR CB " +
            "WHERE CI.NUMCAJA = C.NUMCAJA AND C.CODCOBRADOR = CB.CODCOBRADOR AND CI.CODTIPOEGRESO = TE.CODTIPOEGRESO AND CI.CODMONEDA = M.CODMONEDA AND CI.TIPOINGRESO = 1 AND CI.CODEMPRESA = " + empCodigo + " " + condicionesIngreso +
            " GROUP BY CI.FECINGRESO, C.NUMCAJA, CI.CODTIPOEGRESO, CI.CODMONEDA " +

            "UNION ALL " +

            "/*EGRESOS*/ " +
            "SELECT MAX(2) AS MOVIMIENTO, MAX(1) AS ORDEN,  MAX(CONVERT(VARCHAR(10), CE.FECHAMOVIMIENTO, 103)) AS FECHA, MAX(CAST(CE.FECHAMOVIMIENTO AS DATETIME)) AS FECHAORDEN, MAX(CAST(CE.FECGRA AS DATETIME)) AS HORAORDEN, " +
            "MAX(C.NUMCAJA) AS NUMCAJA, MAX(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, MAX(RTRIM(TE.NUMTIPOEGRESO)) AS TIPO, MAX(RTRIM(TE.DESTIPOEGRESO)) AS CONCEPTO, " +
            "MAX(CE.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, SUM(CE.IMPORTE) AS IMPORTE, SUM(CE.IMPORTE * CE.COTIZACION1) AS IMPORTEINFORME " +
            "FROM CAJAEGRESOS CE, CAJA C, TIPOEGRESO TE, MONEDA M, COBRADOR CB " +
            "WHERE CE.NUMCAJA = C.NUMCAJA AND C.CODCOBRADOR = CB.CODCOBRADOR AND CE.CODTIPOEGRESO = TE.CODTIPOEGRESO AND CE.CODMONEDA = M.CODMONEDA AND CE.CODEMPRESA = " + empCodigo + " " + condicionesEgreso +
            " GROUP BY CE.FECHAMOVIMIENTO, C.NUMCAJA, CE.CODTIPOEGRESO, CE.CODMONEDA " +

            "UNION ALL " +

            "/*FACTURAS COBRADAS*/ " +
            "SELECT MAX(3) AS MOVIMIENTO, MAX(1) AS ORDEN,  MAX(CONVERT(VARCHAR(10), CI.FECINGRESO, 103)) AS FECHA, MAX(CAST(CI.FECINGRESO AS DATETIME)) AS FECHAORDEN, MAX(CAST(CI.FECGRA AS DATETIME)) AS HORAORDEN, " +
            "MAX(C.NUMCAJA) AS NUMCAJA, MAX(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, MAX(RTRIM(TF.NUMFORCOBRO)) AS TIPO, MAX(RTRIM(TF.DESFORCOBRO) + ' POR FACTURAS CONTADO ') AS CONCEPTO, " +
            "MAX(CF.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, SUM(CF.IMPORTE) AS IMPORTE, SUM(CF.IMPORTE * CF.COTIZACION1) AS IMPORTEINFORME " +
            "FROM CAJAINGRESOS CI, CAJA C, CAJAFORMACOBRO CF, TIPOFORMACOBRO TF, MONEDA M, COBRADOR CB " +
            "WHERE CI.NUMCAJA = C.NUMCAJA AND C.CODCOBRADOR = CB.CODCOBRADOR AND CI.CODINGRESO = CF.CODINGRESO AND CF.CODFORCOBRO = TF.CODFORCOBRO AND CF.CODMONEDA = M.CODMONEDA AND CI.TIPOINGRESO = 0 AND CI.CODEMPRESA = " + empCodigo + " " + condicionesIngreso +
            " GROUP BY CI.FECINGRESO, C.NUMCAJA, CF.CODFORCOBRO, CF.CODMONEDA " +

            "UNION ALL " +

            "/*VUELTO*/ " +
            "SELECT MAX(4) AS MOVIMIENTO, MAX(2) AS ORDEN, MAX(CONVERT(VARCHAR(10), CI.FECINGRESO, 103)) AS FECHA, MAX(CAST(CI.FECINGRESO AS DATETIME)) AS FECHAORDEN, MAX(CAST(CI.FECGRA AS DATETIME)) AS HORAORDEN, " +
            "MAX(C.NUMCAJA) AS NUMCAJA, MAX(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, MAX('') AS TIPO, MAX('VUELTO') AS CONCEPTO, MAX(CI.CODMONEDA) AS CODMONEDA, " +
            "MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, SUM(CI.VUELTO) * -1 AS IMPORTE, SUM(CI.VUELTO * CI.COTIZACION1) * -1 AS IMPORTEINFORME " +
            "FROM CAJAINGRESOS CI, CAJA C, MONEDA M, COBRADOR CB " +
            "WHERE CI.NUMCAJA = C.NUMCAJA AND C.CODCOBRADOR = CB.CODCOBRADOR AND CI.CODMONEDA = M.CODMONEDA AND CI.TIPOINGRESO = 0 AND CI.CODEMPRESA = " + empCodigo + " " + condicionesIngreso +
            " GROUP BY CI.FECINGRESO, C.NUMCAJA, CI.CODMONEDA ";

            // Sorting by date and then box keeps every row of one date and box together. The group
            // check in the loop relies on this.
            sql += "ORDER BY FECHAORDEN, CAJA, ORDEN, HORAORDEN, TIPO, NUMMONEDA";
            
            try
            {
                ds.ReadXml(direccion);
                ser.Abrir(ref sqlc);
                cmd.Connection = sqlc;
                cmd.CommandText = sql;
                dr = cmd.ExecuteReader();

                while (dr.Read())
                {
                    // A new date or box starts a group. Its balance rows are written before the
                    // group's first movement row.
                    if (Microsoft.VisualBasic.CompilerServices.Operators.ConditionalCompareObjectNotEqual(fechaSql, dr["FECHA"], false) || cajaSql != Microsoft.VisualBasic.CompilerServices.Conversions.ToString(dr["NUMCAJA"]))
                    {
                        fechaSql = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(dr["FECHA"]);
                        cajaSql = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(dr["NUMCAJA"]);
                        // Both balance queries of the group reuse these two parameters.
                        cmd1.Parameters.Clear();
                        cmd1.Parameters.AddWithValue("@numCajaSaldo", dr["NUMCAJA"]);
                        // This is the dd/mm/yyyy text from CONVERT style 103. CAST to DATETIME
                        // reads it under the session's date format, so that format must be day
                        // first.
                        cmd1.Parameters.AddWithValue("@fechaSaldo", fechaSql);
                        sql = "";
                        // The opening balance is SALDOINICIAL from that box's closing dated that
                        // same day, with one row per currency.
                        sql = "SELECT CS.SALDOINICIAL AS IMPORTE, " +
                            "(CS.SALDOINICIAL * CS.COTIZACION1) AS IMPORTEINFORME, CS.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA " +
                            "FROM CAJACIERRE CCI, CAJASALDO CS, MONEDA M WHERE CCI.NUMCIERRE = CS.NUMCIERRE AND CS.CODMONEDA = M.CODMONEDA " +
                            "AND CCI.NUMCAJA = @numCajaSaldo AND CCI.CODEMPRESA = " + empCodigo +
                            " AND CCI.FECCIERRE = CAST(@fechaSaldo AS DATETIME)";
                        try
                        {
                            ser.Abrir(ref sqlc1);
                            cmd1.Connection = sqlc1;
                            cmd1.CommandText = sql;
                            dr1 = cmd1.ExecuteReader();

                            // With no closing that day, the query falls back to SALDOCIERRE of the
                            // highest NUMCIERRE dated earlier. For example, with no closing on
                            // 05/03 and the last one on 03/03, the 03/03 closing balances are
                            // used. If no earlier closing exists, MAX yields NULL, no row matches,
                            // and no SALDO INICIAL is written.
                            if (!dr1.HasRows) {
                                // The first reader must be closed before cmd1 runs again on the
                                // same connection.
                                dr1.Close();
                                sql = "";
                                sql = "SELECT CS.SALDOCIERRE AS IMPORTE, " +
                                    "(CS.SALDOCIERRE * CS.COTIZACION1) AS IMPORTEINFORME, CS.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA " +
                                    "FROM CAJASALDO CS, MONEDA M WHERE CS.CODMONEDA = M.CODMONEDA " +
                                    "AND CS.NUMCIERRE = (SELECT MAX(CCI.NUMCIERRE) FROM CAJACIERRE CCI WHERE CCI.NUMCAJA = @numCajaSaldo AND CCI.CODEMPRESA = " + empCodigo +
                                    " AND CCI.FECCIERRE < CAST(@fechaSaldo AS DATETIME))";
                                cmd1.CommandText = sql;
                                dr1 = cmd1.ExecuteReader();

                            }
                            // Numero1 keeps the balance in its own currency, and Numero2 holds it
                            // in the report currency.
                            while (dr1.Read())
                            {
                                row = ds.Tables["Detalle"].NewRow();
                                row["Campo1"] = dr["FECHA"];
                                row["Campo2"] = dr["CAJA"];
                                row["Campo3"] = "SALDO INICIAL";
                                row["Campo4"] = dr1["NUMMONEDA"];
                                row["Numero1"] = dr1["IMPORTE"];
                                if (codMoneda == Microsoft.VisualBasic.CompilerServices.Conversions.ToLong(dr1["CODMONEDA"]))
                                    row["Numero2"] = dr1["IMPORTE"];
                                else
                                    row["Numero2"] = System.Math.Round(Microsoft.VisualBasic.CompilerServices.Conversions.ToDouble(Microsoft.VisualBasic.CompilerServices.Operators.DivideObject(dr1["IMPORTEINFORME"], cotizacion)), canDecimales);
                                ds.Tables["Detalle"].Rows.Add(row);
                            }
                        }
                        catch (System.Exception ex)
                        {
                            // A failed balance lookup is reported, and the loop still goes on to
                            // write the movement row.
                            Microsoft.VisualBasic.Interaction.MsgBox(ex.ToString());
                        }
                        finally
                        {
                            dr1.Close();
                        }

                        // SALDO REAL rows come from SALDOCIERRE of the closing dated that same
                        // day. If there is none, no row is written.
                        if (tipo == 1)
                        {

                            sql = "";
                            sql = "SELECT CS.SALDOCIERRE AS IMPORTE, " +
                                "(CS.SALDOCIERRE * CS.COTIZACION1) AS IMPORTEINFORME, CS.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA " +
                                "FROM CAJACIERRE CCI, CAJASALDO CS, MONEDA M WHERE CCI.NUMCIERRE = CS.NUMCIERRE AND CS.CODMONEDA = M.CODMONEDA " +
                                "AND CCI.NUMCAJA = @numCajaSaldo AND CCI.CODEMPRESA = " + empCodigo +
                                " AND CCI.FECCIERRE = CAST(@fechaSaldo AS DATETIME)";
                            try
                            {
                                // This runs on sqlc1, which must not still have an open reader, so
                                // it depends on the Close in the finally above.
                                cmd1.CommandText = sql;
                                dr1 = cmd1.ExecuteReader();
                                while (dr1.Read())
                                {
                                    row = ds.Tables["Detalle"].NewRow();
                                    row["Campo1"] = dr["FECHA"];
                                    row["Campo2"] = dr["CAJA"];
                                    row["Campo3"] = "SALDO REAL";
                                    row["Campo4"] = dr1["NUMMONEDA"];
                                    row["Numero1"] = dr1["IMPORTE"];
                                    if (codMoneda == Microsoft.VisualBasic.CompilerServices.Conversions.ToLong(dr1["CODMONEDA"]))
                                        row["Numero2"] = dr1["IMPORTE"];
                                    else
                                        row["Numero2"] = System.Math.Round(Microsoft.VisualBasic.CompilerServices.Conversions.ToDouble(Microsoft.VisualBasic.CompilerServices.Operators.DivideObject(dr1["IMPORTEINFORME"], cotizacion)), canDecimales);
                                    ds.Tables["Detalle"].Rows.Add(row);
                                }
                            }
                            catch (System.Exception ex)
                            {
                                Microsoft.VisualBasic.Interaction.MsgBox(ex.ToString());
                            }
                            finally
                            {
                                dr1.Close();
                            }
                        }
                    }

                    row = ds.Tables["Detalle"].NewRow();
                    row["Campo1"] = dr["FECHA"];
                    row["Campo2"] = dr["CAJA"];
                    row["Campo3"] = dr["CONCEPTO"];
                    row["Campo4"] = dr["NUMMONEDA"];
                    // EGRESOS rows (MOVIMIENTO 2) fill the Numero3 and Numero4 columns. All other
                    // movements, including the negative VUELTO, fill Numero1 and Numero2, so
                    // change reduces the incoming total.
                    if (!Microsoft.VisualBasic.CompilerServices.Operators.ConditionalCompareObjectEqual(dr["MOVIMIENTO"], 2, false))
                    {

                        row["Numero1"] = dr["IMPORTE"];
                        if (codMoneda == Microsoft.VisualBasic.CompilerServices.Conversions.ToLong(dr["CODMONEDA"]))
                            row["Numero2"] = dr["IMPORTE"];
                        else
                            row["Numero2"] = System.Math.Round(Microsoft.VisualBasic.CompilerServices.Conversions.ToDouble(Microsoft.VisualBasic.CompilerServices.Operators.DivideObject(dr["IMPORTEINFORME"], cotizacion)), canDecimales);
                    }
                    else { 
                        row["Numero3"] = dr["IMPORTE"];
                        if (codMoneda == Microsoft.VisualBasic.CompilerServices.Conversions.ToLong(dr["CODMONEDA"]))
                            row["Numero4"] = dr["IMPORTE"];
                        else
                            row["Numero4"] = System.Math.Round(Microsoft.VisualBasic.CompilerServices.Conversions.ToDouble(Microsoft.VisualBasic.CompilerServices.Operators.DivideObject(dr["IMPORTEINFORME"], cotizacion)), canDecimales);
                    
                    }

                    ds.Tables["Detalle"].Rows.Add(row);
                }

                row = ds.Tables["Cabecera"].NewRow();
                row["Campo1"] = empDescripcion;
                row["Campo2"] = desdeFecha;
                row["Campo3"] = hastaFecha;
                row["Campo4"] = desdeCaja;
                row["Campo5"] = hastaCaja;
                // Campo7 and Campo8 stay unset unless hora is true.
                if(hora)
                {
                    row["Campo7"] = desdeHora;
                    row["Campo8"] = hastaHora;
                }
                row["Campo6"] = moneda;
                row["Numero2"] = cotizacion;
                ds.Tables["Cabecera"].Rows.Add(row);
            }
            catch (System.Exception ex)
            {
                Microsoft.VisualBasic.Interaction.MsgBox(ex.ToString());
            }
            finally
            {
                // sqlc1 is closed as well, since the nested balance lookups use it.
                ser.Cerrar(ref sqlc);
                ser.Cerrar(ref sqlc1);
            }
            
            return ds;
        }

    }


}
