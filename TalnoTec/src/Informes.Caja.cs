/*
 * Builds two cash-register reports as DataSets: a detailed movement sheet for a register and date,
 * and per-concept totals over a range of registers and dates. Each method builds one UNION ALL
 * query, appending the caller's condition fragments right after the company filter, then reloads
 * the report layout from the XML at direccion into the shared ds. It then streams the result
 * through dr into generic Detalle columns and adds one Cabecera row. ds, sql, cmd, dr, row and
 * sqlc are shared class members, so each call first clears ds and overwrites the previous report.
 * Amounts in other currencies are converted to the report currency by dividing IMPORTEINFORME by
 * cotizacion.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using Funcion;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace TalnoTec
{
	public partial class Informes
	{
		/// <summary>
		/// Caja, Fecha, moneda and cotizacion are only printed in the header. All filtering comes
		/// from the three condition strings, which are concatenated raw into the SQL. Each must be
		/// empty or start with AND and use the aliases CI (income), CE (expenses) or V (sales).
		/// </summary>
		public DataSet infPlanillaRendicionCaja(string Caja, string Fecha, long codMoneda, string moneda, string cotizacion, int canDecimales,
		                                        string condicionesIngreso, string condicionesEgreso, string condicionesVenta)
		{
			// Empties the rows left by the previous report before the layout is read again below.
			ds.Clear();
			sql = "";
			// Six blocks, tagged by ORDEN. 1 covers cash-sale payments per payment form, with card
			// data when present, plus the change returned as a negative EFE line. 2 covers credit
			// sales (MODALIDADPAGO 1, ESTADO 0), 3 annulled sales (ESTADO 1), 4 miscellaneous
			// income (TIPOINGRESO 1) and 5 expenses. The column names of a UNION come from the
			// first block, so the unaliased OBSERVACION of the expense block is still read as
			// OBSERVACION. The final ORDER BY sorts the combined result.
			sql = " SELECT CONVERT(VARCHAR, CI.FECINGRESO, 103) AS FECHA, " + 
				" C.NUMCAJA AS NUMCAJA, (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " + 
				" CI.FECINGRESO AS FECHAORDEN, " + 
				" 1 AS ORDEN, 'Ventas por Factura Contado' AS TITULO, " + 
				" RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO, RTRIM(TF.DESFORCOBRO) AS CONCEPTO, '' AS OBSERVACION, " + 
				" M.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " + 
				" CF.IMPORTE, (CF.IMPORTE * CF.COTIZACION1) AS IMPORTEINFORME, " + 
				" ISNULL(RTRIM(T.NUMTIPOTARJE), '') AS NUMTARJETA, ISNULL(RTRIM(DESTARJETA), '') AS TARJETA " + 
				" FROM CAJAINGRESOS CI INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " + 
				" INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " + 
				" INNER JOIN CAJAFORMACOBRO CF ON CI.CODINGRESO = CF.CODINGRESO " + 
				" INNER JOIN TIPOFORMACOBRO TF ON CF.CODFORCOBRO = TF.CODFORCOBRO " + 
				" INNER JOIN MONEDA M ON CF.CODMONEDA = M.CODMONEDA " + 
				" LEFT OUTER JOIN CAJATARJETAS CJ ON CF.CODFORMACOBRO = CJ.CODFORMACOBRO AND CF.CODINGRESO = CJ.CODINGRESO " + 
				" LEFT OUTER JOIN TIPOTARJETA T ON CJ.CODTARJETA = T.CODTARJETA " + 
				" WHERE CI.CODEMPRESA = " + empCodigo + " " + condicionesIngreso + 
				" UNION ALL " + 
				" SELECT CONVERT(VARCHAR, CI.FECINGRESO, 103) AS FECHA, " + 
				" C.NUMCAJA AS NUMCAJA, (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " + 
				" CI.FECINGRESO AS FECHAORDEN, " + 
				" 1 AS ORDEN, 'Ventas por Factura Contado' AS TITULO, " + 
				" 'EFE' NUMFORCOBRO, 'EFECTIVO' AS CONCEPTO, " + 
				" '' AS OBSERVACION, " + 
				" M.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " + 
				" -1 * CI.VUELTO AS IMPORTE, -1 * (CI.VUELTO * CI.COTIZACION1) AS IMPORTEINFORME, " + 
				" '' AS NUMTARJETA, '' AS TARJETA " + 
				" FROM CAJAINGRESOS CI INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " + 
				" INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " + 
				" INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA " + 
				" WHERE CI.CODEMPRESA = " + empCodigo + " " + condicionesIngreso + 
				" AND CI.VUELTO IS NOT NULL " + 
				" AND CI.VUELTO > 0 " + 
				" UNION ALL " + 
				" SELECT CONVERT(VARCHAR, V.FECHAVENTA, 103) AS FECHA, " + 
				" C.NUMCAJA AS NUMCAJA, (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " + 
				" V.FECHAVENTA AS FECHAORDEN, " + 
				" 2 AS ORDEN, 'Ventas por Factura Crédito' AS TITULO, " + 
				" (RTRIM(TC.NUMTIPOCOMPRO) + ' ' + RTRIM(V.NUMVENTA)) NUMFORCOBRO, (RTRIM(TC.NUMTIPOCOMPRO) + ' ' + RTRIM(V.NUMVENTA)) + ' - ' + LTRIM(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CONCEPTO, " + 
				" '' AS OBSERVACION, " + 
				" M.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " + 
				" (V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) AS IMPORTE, " + 
				" ((V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) * V.COTIZACION1) AS IMPORTEINFORME, " + 
				" '' AS NUMTARJETA, '' AS TARJETA " + 
				" FROM VENTAS V INNER JOIN COBRADOR CB ON V.CODUSUARIO = CB.USUARIO " + 
				" INNER JOIN CAJA C ON C.CODCOBRADOR = CB.CODCOBRADOR " + 
				" INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA " + 
				" INNER JOIN CLIENTES CL ON V.CODCLIENTE = CL.CODCLIENTE " + 
				" INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE " + 
				" WHERE V.CODEMPRESA = " + empCodigo + " " + condicionesVenta + 
				" AND V.MODALIDADPAGO = 1 " + 
				" AND V.ESTADO = 0 " + 
				" UNION ALL " + 
				" SELECT CONVERT(VARCHAR, V.FECHAVENTA, 103) AS FECHA, " + 
				" C.NUMCAJA AS NUMCAJA, (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " + 
				" V.FECHAVENTA AS FECHAORDEN, " + 
				" 3 AS ORDEN, 'Facturas Anuladas' AS TITULO, " + 
				" (RTRIM(TC.NUMTIPOCOMPRO) + ' ' + RTRIM(V.NUMVENTA)) NUMFORCOBRO, (RTRIM(TC.NUMTIPOCOMPRO) + ' ' + RTRIM(V.NUMVENTA)) + ' - ' + LTRIM(RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE)) AS CONCEPTO, " + 
				" '' AS OBSERVACION, " + 
				" M.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " + 
				" (V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) AS IMPORTE, " + 
				" ((V.TOTALEXENTA + V.TOTALGRAVADA + V.TOTALIVA - V.TOTALDESCUENTO) * V.COTIZACION1) AS IMPORTEINFORME, " + 
				" '' AS NUMTARJETA, '' AS TARJETA " + 
				" FROM VENTAS V INNER JOIN COBRADOR CB ON V.CODUSUARIO = CB.USUARIO " + 
				" INNER JOIN CAJA C ON C.CODCOBRADOR = CB.CODCOBRADOR " + 
				" INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA " + 
				" INNER JOIN CLIENTES CL ON V.CODCLIENTE = CL.CODCLIENTE " + 
				" INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE " + 
				" WHERE V.CODEMPRESA = " + empCodigo + " " + condicionesVenta + 
				" AND V.ESTADO = 1 " + 
				" UNION ALL " + 
				" SELECT CONVERT(VARCHAR(10), CI.FECINGRESO, 103) AS FECHA, " + 
				" C.NUMCAJA AS NUMCAJA, (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " + 
				" CAST(CI.FECINGRESO AS DATETIME) AS FECHAORDEN, " + 
				" 4 AS ORDEN, 'Ingresos Varios' AS TITULO, " + 
				" RTRIM(TE.NUMTIPOEGRESO) AS NUMFORCOBRO, RTRIM(TE.DESTIPOEGRESO) AS CONCEPTO, " + 
				" '' AS OBSERVACION, " + 
				" CI.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " + 
				" CI.IMPORTE AS IMPORTE, " + 
				" (CI.IMPORTE * CI.COTIZACION1) AS IMPORTEINFORME, " + 
				" '' AS NUMTARJETA, '' AS TARJETA " + 
				" FROM CAJAINGRESOS CI INNER JOIN CAJA C ON CI.NUMCAJA = C.NUMCAJA " + 
				" INNER JOIN TIPOEGRESO TE ON CI.CODTIPOEGRESO = TE.CODTIPOEGRESO " + 
				" INNER JOIN MONEDA M ON CI.CODMONEDA = M.CODMONEDA " + 
				" INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " + 
				" WHERE CI.CODEMPRESA = " + empCodigo + " " + condicionesIngreso + 
				" AND CI.TIPOINGRESO = 1 " + 
				" UNION ALL " + 
				" SELECT CONVERT(VARCHAR(10), CE.FECHAMOVIMIENTO, 103) AS FECHA, " + 
				" C.NUMCAJA AS NUMCAJA, (RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " + 
				" CE.FECHAMOVIMIENTO AS FECHAORDEN, " + 
				" 5 AS ORDEN, 'Egresos Varios' AS TITULO, " + 
				" RTRIM(TE.NUMTIPOEGRESO) AS NUMFORCOBRO, RTRIM(TE.DESTIPOEGRESO) AS CONCEPTO, " + 
				" RTRIM(CE.OBSERVACION), " + 
				" CE.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, RTRIM(M.DESMONEDA) AS DESMONEDA, " + 
				" CE.IMPORTE AS IMPORTE, " + 
				" (CE.IMPORTE * CE.COTIZACION1) AS IMPORTEINFORME, " + 
				" '' AS NUMTARJETA, '' AS TARJETA " + 
				" FROM CAJAEGRESOS CE INNER JOIN CAJA C ON CE.NUMCAJA = C.NUMCAJA " + 
				" INNER JOIN TIPOEGRESO TE ON CE.CODTIPOEGRESO = TE.CODTIPOEGRESO " + 
				" INNER JOIN MONEDA M ON CE.CODMONEDA = M.CODMONEDA " + 
				" INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " + 
				" WHERE CE.CODEMPRESA = " + empCodigo + " " + condicionesEgreso + 
				" ORDER BY FECHAORDEN, NUMCAJA, ORDEN, CONCEPTO, NUMMONEDA, TARJETA ";    
			try {
				// NewRow on Detalle and Cabecera relies on the table layout defined in this XML
				// file.
				ds.ReadXml(direccion);
				ser.Abrir(ref sqlc);
				cmd.Connection = sqlc;
				cmd.CommandText = sql;
				// The reader stays open until the finally block closes it.
				dr = cmd.ExecuteReader();
				while (dr.Read())
				{
					// Detalle columns are generic. Campo1-4 hold date, register, code and concept,
					// Numero1 the original amount and Numero2 the converted amount.
					row = ds.Tables["Detalle"].NewRow();
					row["Campo1"] = dr["FECHA"];
					row["Campo2"] = dr["CAJA"];
					row["Campo3"] = dr["NUMFORCOBRO"];
					row["Campo4"] = dr["CONCEPTO"];
					// Every block except the card join yields '' for TARJETA, so only card
					// payments take the branch that prints the card code and name and marks Campo7
					// with TAR.
					if(dr["TARJETA"].Equals("")) {
						row["Campo5"] = dr["NUMMONEDA"];
						row["Campo6"] = dr["DESMONEDA"];
						row["Campo7"] = "";
					}
					else{
						row["Campo5"] = dr["NUMTARJETA"];
						row["Campo6"] = dr["TARJETA"];
						row["Campo7"] = "TAR";
					}
					row["Numero1"] = dr["IMPORTE"];
					// When the row's currency is the report currency, the original amount is
					// copied unchanged and no rounding is applied.
					if (Operators.ConditionalCompareObjectEqual(codMoneda, dr["CODMONEDA"], false))
						row["Numero2"] = dr["IMPORTE"];
					else{
						// IMPORTEINFORME is IMPORTE times the row's COTIZACION1. Dividing by the
						// report cotizacion (a string that DivideObject converts to a number)
						// yields the report currency. For example, IMPORTE 10 at COTIZACION1 7000
						// gives 70000, and with cotizacion "7000" Numero2 is 10.
						row["Numero2"] = Math.Round(Conversions.ToDouble(Operators.DivideObject(dr["IMPORTEINFORME"], cotizacion)), canDecimales);
					}
					try{
						// For sale rows NUMFORCOBRO starts with the voucher type code, so a type
						// beginning with NC is flagged in Campo10.
						if (Strings.Left(Conversions.ToString(dr["NUMFORCOBRO"]), 2).Equals("NC"))
							row["Campo10"] = "NC";
						else{
							row["Campo10"] = "";
						}
					} catch (Exception) {
						// A NUMFORCOBRO that cannot be converted to a string leaves the flag empty
						// instead of aborting the report.
						row["Campo10"] = "";
					}
					// ORDEN and TITULO let the report group rows into the five sections.
					row["Campo11"] = dr["ORDEN"];
					row["Campo12"] = dr["TITULO"];
					row["Campo13"] = dr["OBSERVACION"];
					ds.Tables["Detalle"].Rows.Add(row);
				}
				// The single header row is added after all details. Campo3 and Campo5 are left
				// unset in this report.
				row = ds.Tables["Cabecera"].NewRow();
				row["Campo1"] = empDescripcion;
				row["Campo2"] = Fecha;
				row["Campo4"] = Caja;
				row["Campo6"] = moneda;
				row["Numero2"] = cotizacion;
				ds.Tables["Cabecera"].Rows.Add(row);
			} catch (Exception ex) {
				// Any failure is shown to the user, and ds is still returned with whatever rows
				// were added before the error.
				Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly, null);
			} finally {
				// dr stays null if the reader was never opened, for example when ReadXml or the
				// connection fails.
				if (dr != null)
					dr.Close();
				ser.Cerrar(ref sqlc);
			}
			return ds;
		}        
		/// <summary>
		/// The range and currency arguments are only printed in the header. The rows are selected
		/// by condicionesIngreso (alias CI) and condicionesEgreso (alias CE), which are appended
		/// raw after the company filter.
		/// </summary>
		public DataSet infRangoTotalConceptoCaja(string desdeCaja, string hastaCaja, string desdeFecha, string hastaFecha, 
		                                         long codMoneda, string moneda, string cotizacion, int canDecimales, int tipo,
		                                         string condicionesIngreso, string condicionesEgreso)
		{
			ds.Clear();
			sql = "";
			// Four grouped blocks per register. Income comes by type and currency, expenses by
			// type and currency, cash-sale payments (TIPOINGRESO 0) by payment form and currency,
			// and change returned as a negative cash amount. MAX wraps columns that are constant
			// within a group so they can be selected under GROUP BY, so FECHA is the latest date
			// in each group. MOVIMIENTO is 1 for money in and 2 for money out, and the ORDER BY
			// puts each register's income before its expenses.
			sql = "/*INGRESOS*/ SELECT MAX(1) AS MOVIMIENTO, MAX(CONVERT(VARCHAR(10), CI.FECINGRESO, 103)) AS FECHA, MAX(CAST(CI.FECINGRESO AS DATETIME)) AS FECHAORDEN, MAX(CAST(CI.FECGRA AS DATETIME)) AS HORAORDEN, MAX(C.NUMCAJA) AS NUMCAJA, MAX(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " +
				"MAX(RTRIM(TE.NUMTIPOEGRESO)) AS TIPO , MAX(RTRIM(TE.DESTIPOEGRESO)) AS CONCEPTO, MAX(CI.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, SUM(CI.IMPORTE) AS IMPORTE, SUM(CI.IMPORTE * CI.COTIZACION1) AS IMPORTEINFORME " +
				"FROM CAJAINGRESOS CI, CAJA C, TIPOEGRESO TE, MONEDA M, COBRADOR CB " +
				"WHERE CI.NUMCAJA = C.NUMCAJA AND C.CODCOBRADOR = CB.CODCOBRADOR AND CI.CODTIPOEGRESO = TE.CODTIPOEGRESO AND CI.CODMONEDA = M.CODMONEDA AND CI.TIPOINGRESO = 1 AND CI.CODEMPRESA = " + empCodigo + " " + condicionesIngreso + " " +
				"GROUP BY C.NUMCAJA, CI.CODTIPOEGRESO, CI.CODMONEDA " +
				"UNION ALL " +
				"/*EGRESOS*/ SELECT MAX(2) AS MOVIMIENTO, MAX(CONVERT(VARCHAR(10), CE.FECHAMOVIMIENTO, 103)) AS FECHA, MAX(CAST(CE.FECHAMOVIMIENTO AS DATETIME)) AS FECHAORDEN, MAX(CAST(CE.FECGRA AS DATETIME)) AS HORAORDEN, MAX(C.NUMCAJA) AS NUMCAJA, MAX(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " +
				"MAX(RTRIM(TE.NUMTIPOEGRESO)) AS TIPO, MAX(RTRIM(TE.DESTIPOEGRESO)) AS CONCEPTO, MAX(CE.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, SUM(CE.IMPORTE) AS IMPORTE, SUM(CE.IMPORTE * CE.COTIZACION1) AS IMPORTEINFORME " +
				"FROM CAJAEGRESOS CE, CAJA C, TIPOEGRESO TE, MONEDA M, COBRADOR CB " +
				"WHERE CE.NUMCAJA = C.NUMCAJA AND C.CODCOBRADOR = CB.CODCOBRADOR AND CE.CODTIPOEGRESO = TE.CODTIPOEGRESO AND CE.CODMONEDA = M.CODMONEDA AND CE.CODEMPRESA = " + empCodigo + " " + condicionesEgreso + " " +
				"GROUP BY C.NUMCAJA, CE.CODTIPOEGRESO, CE.CODMONEDA " +
				"UNION ALL " +
				"/*FACTURAS COBRADAS*/ SELECT MAX(1) AS MOVIMIENTO, MAX(CONVERT(VARCHAR(10), CI.FECINGRESO, 103)) AS FECHA, MAX(CAST(CI.FECINGRESO AS DATETIME)) AS FECHAORDEN, MAX(CAST(CI.FECGRA AS DATETIME)) AS HORAORDEN, MAX(C.NUMCAJA) AS NUMCAJA, MAX(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " +
				"MAX(RTRIM(TF.NUMFORCOBRO)) AS TIPO, MAX(RTRIM(TF.DESFORCOBRO) + ' POR FACTURAS CONTADO ') AS CONCEPTO, MAX(CF.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, SUM(CF.IMPORTE) AS IMPORTE, SUM(CF.IMPORTE * CF.COTIZACION1) AS IMPORTEINFORME " +
				"FROM CAJAINGRESOS CI, CAJA C, CAJAFORMACOBRO CF, TIPOFORMACOBRO TF, MONEDA M, COBRADOR CB " +
				"WHERE CI.NUMCAJA = C.NUMCAJA AND C.CODCOBRADOR = CB.CODCOBRADOR AND CI.CODINGRESO = CF.CODINGRESO AND CF.CODFORCOBRO = TF.CODFORCOBRO AND CF.CODMONEDA = M.CODMONEDA AND CI.TIPOINGRESO = 0 AND CI.CODEMPRESA = " + empCodigo + " " + condicionesIngreso + " " +
				"GROUP BY C.NUMCAJA, CF.CODFORCOBRO, CF.CODMONEDA " +
				"UNION ALL " +
				"/*VUELTO*/ SELECT MAX(1) AS MOVIMIENTO, MAX(CONVERT(VARCHAR(10), CI.FECINGRESO, 103)) AS FECHA, MAX(CAST(CI.FECINGRESO AS DATETIME)) AS FECHAORDEN, MAX(CAST(CI.FECGRA AS DATETIME)) AS HORAORDEN, MAX(C.NUMCAJA) AS NUMCAJA, MAX(RTRIM(C.NUMEROCAJA) + ' - ' + RTRIM(CB.DESCOBRADOR)) AS CAJA, " +
				"MAX('EFE') AS TIPO, ('EFECTIVO POR FACTURAS CONTADO ') AS CONCEPTO, MAX(CI.CODMONEDA) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, SUM(CI.VUELTO) * -1 AS IMPORTE, SUM(CI.VUELTO * CI.COTIZACION1) * -1 AS IMPORTEINFORME " +
				"FROM CAJAINGRESOS CI, CAJA C, MONEDA M, COBRADOR CB " +
				"WHERE CI.NUMCAJA = C.NUMCAJA AND C.CODCOBRADOR = CB.CODCOBRADOR AND CI.CODMONEDA = M.CODMONEDA AND CI.TIPOINGRESO = 0 AND CI.CODEMPRESA = " + empCodigo + " " + condicionesIngreso + " " +
				"GROUP BY C.NUMCAJA, CI.CODMONEDA " +
				"ORDER BY CAJA, MOVIMIENTO, CONCEPTO, NUMMONEDA";
			try {
				ds.ReadXml(direccion);
				ser.Abrir(ref sqlc);
				cmd.Connection = sqlc;
				cmd.CommandText = sql;
				dr = cmd.ExecuteReader();
				// Each grouped row becomes one Detalle row. Campo1 holds the movement kind, and
				// Campo2-4 hold register, concept and currency code.
				while (dr.Read())
				{
					row = ds.Tables["Detalle"].NewRow();
					row["Campo1"] = dr["MOVIMIENTO"];
					row["Campo2"] = dr["CAJA"];
					row["Campo3"] = dr["CONCEPTO"];
					row["Campo4"] = dr["NUMMONEDA"];
					// MAX(1) comes back as a boxed Int32, so Equals(1) matches income rows. Income
					// amounts go to Numero1/Numero2, and expense amounts (MOVIMIENTO 2) to
					// Numero3/Numero4, so the report can sum the two sides separately.
					if (dr["MOVIMIENTO"].Equals(1)){
						row["Numero1"] = dr["IMPORTE"];
						// Same conversion rule as the detailed report: same currency copies
						// IMPORTE, other currencies divide IMPORTEINFORME by cotizacion and round
						// to canDecimales.
						if (Operators.ConditionalCompareObjectEqual(codMoneda, dr["CODMONEDA"], false))
							row["Numero2"] = dr["IMPORTE"];
						else	
							row["Numero2"] = Math.Round(Conversions.ToDouble(Operators.DivideObject(dr["IMPORTEINFORME"], cotizacion)), canDecimales);
					} else {
						row["Numero3"] = dr["IMPORTE"];
						if (Operators.ConditionalCompareObjectEqual(codMoneda, dr["CODMONEDA"], false))
							row["Numero4"] = dr["IMPORTE"];
						else
							row["Numero4"] = Math.Round(Conversions.ToDouble(Operators.DivideObject(dr["IMPORTEINFORME"], cotizacion)), canDecimales);
					}
					ds.Tables["Detalle"].Rows.Add(row);
				} 
				// The header carries the company, the date and register ranges, the currency name
				// and the cotizacion.
				row = ds.Tables["Cabecera"].NewRow();
				row["Campo1"] = empDescripcion;
				row["Campo2"] = desdeFecha;
				row["Campo3"] = hastaFecha;
				row["Campo4"] = desdeCaja;
				row["Campo5"] = hastaCaja;
				row["Campo6"] = moneda;
				row["Numero2"] = cotizacion;
				ds.Tables["Cabecera"].Rows.Add(row);
			} catch (Exception ex) {
				// The error is shown and ds is returned as filled so far.
				Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly, null);
			} finally {
				// Both connection members are passed to Cerrar here.
				ser.Cerrar(ref sqlc);
				ser.Cerrar(ref sqlc1);
			}
			return ds;
		}
	}
}
