using System;
using System.IO;
using System.Data.SqlClient;
using System.Xml;
using System.Data.OleDb;
using System.Text;
using System.Data;
using System.Globalization;
using System.Text.RegularExpressions;

namespace drasario
{


	public class LeerExcelHonorariosAccess
	{
		public static OleDbConnection connx = new OleDbConnection();

       public string gstrempresa="";
       public bool  errores=false;
       public string strErrores="<tabla>";
	   public int intCargas=0;
       public System.Text.StringBuilder ostrxml = new System.Text.StringBuilder();
       public string strDetalle="";
	   public string strmensaje="";
	   public string strmensaje2="";
	   public string strmensaje_error="";
	   public string strpagina="";
	   public string gstrconexion ="";
	   public string gstrusuario="";
	   public string strmensaje_correctos="";
	   public string txtcodigo_cuenta1="";
	   public string centro="";
	   public string centro2="";
	   public string req_auxiliar="";
	   public string auxiliar="";

		public LeerExcelHonorariosAccess() {
		}

        public void writexml(string strmsg,string strmsg2, string pagina, string strerrores, string strbuenos)
        {
			strmensaje	=strmsg;
			strpagina	=pagina	;
			strmensaje_error=strerrores;
			strmensaje_correctos=strbuenos;

			strmensaje2=strmsg2;
			
		}




	public string procesar(string strempresa,string strusuario,string strconexion , string SaveLocation , string strfecha)		{
  	 string linea="";
  string strnombre_caja="";
  string strrutmandante="";
  string salida="";

  gstrconexion = strconexion;
ConnectToSql(strconexion);


using System.IO.StreamReader file = new System.IO.StreamReader(SaveLocation, System.Text.Encoding.UTF8);

String content = System.IO.File.ReadAllText(SaveLocation);

string [] parts = Regex.Split(content, @"<strong>Pagado</strong>");

while ((linea = file.ReadLine()) != null)
  {

	  if(linea.IndexOf("Contribuyente:")>=0){
 			strnombre_caja=linea.Replace("<tr><td colspan=\"10\">Contribuyente:","");
			strnombre_caja=strnombre_caja.Replace("<br>","");
		System.Console.WriteLine(strnombre_caja);
	   }	  

	  if(linea.IndexOf("RUT :")>=0){
			strrutmandante=linea.Replace("<tr><td colspan=\"10\">Contribuyente:","");
			strrutmandante=strrutmandante.Replace("RUT :","");
			System.Console.WriteLine(strrutmandante);
			// validar_rut looks up the company with this RUT in admempresa; a file of another
			// taxpayer, or a company without a commercial name, aborts with "SIN RUT".
			if(validar_rut(strrutmandante)==""){
				connx.Close();
				return "SIN RUT";
			}
			break;
	   }	  
  }//fin while

	      System.Text.StringBuilder sb = new System.Text.StringBuilder();
	      sb.Append("[tabla]");

		  // parts[1] is the text after the first "<strong>Pagado</strong>" header; a report without
		  // that header has no receipts and gives an empty table.
		  string tabla = parts.Length > 1 ? parts[1] : "";
		  tabla=tabla.Replace("\n","");
		  tabla=tabla.Replace("\t","");
		  // Removes the footnote text so it does not land in a column of the last row.
		  tabla=tabla.Replace("(*) Los valores totales no consideran los montos de las boletas anuladas.","");
		  tabla=tabla.Replace("</table>","");
		  tabla=tabla.Replace("<td>","");
		  tabla=tabla.Replace("<tr>","");
		  tabla=tabla.Replace("<div align=\"right\">","");
		  tabla=tabla.Replace("</div>","");

		  // After stripping <tr> and <td>, each "</tr>" ends one row and each "</td>" ends one
		  // cell, giving cells in column order.
		  string[] filas = Regex.Split(tabla, "</tr>");

		  // Starts at 1 because element 0 is the rest of the header row that ends before the first
		  // "</tr>".
		  for (int fila = 1; fila < filas.Length; fila++)
		  {
			  string registro = filas[fila];
			  System.Console.WriteLine(registro);

			  string[] parrafo = Regex.Split(registro, "</td>");
			  // A row with fewer than 10 cells ends the table, so every later row is skipped too.
			  if(parrafo.Length < 10) break;

			  string numfac = parrafo[0];
			  string fecha = parrafo[1];
			  string estado_dte = parrafo[2];
			  string fecha_anulacion = parrafo[3];
			  string rut = parrafo[4];
			  string razon_social = parrafo[5];
			  string soc = parrafo[6];
			  string bruto = parrafo[7];
			  string retenido = parrafo[8];
			  string pagado = parrafo[9];

			  agregar_fila(sb, numfac, fecha, estado_dte, fecha_anulacion, rut, razon_social, soc, bruto, retenido, pagado);
		  }

		  sb.Append("[/tabla]");
		  salida = sb.ToString();

connx.Close();
return salida;



}//fin procesar





public string procesar_xlsx(string strempresa,string strusuario,string strconexion , string SaveLocation , string strfecha)		{
		string salida="";

  gstrconexion = strconexion;
ConnectToSql(strconexion);

		string strpais="";
		string strrutmandante="";

	      System.Text.StringBuilder sb = new System.Text.StringBuilder();
	      sb.Append("[tabla]");

				using var workbook = new ClosedXML.Excel.XLWorkbook(SaveLocation);
				var worksheet = workbook.Worksheet( 1 );

		        // LastRowUsed returns null on an empty sheet, which then has no rows to read.
		        var totalRows = worksheet.LastRowUsed()?.RowNumber() ?? 0;

				for (int fila_factura = 1; fila_factura <= totalRows; ++fila_factura)
						 {


							  // Row 1 holds the country and row 2 the company RUT line; the
							  // receipts start at row 7.
							  if(fila_factura==1){
 						 		strpais	=		worksheet.Row( fila_factura ).Cell(1).Value.ToString();				
 							 }

							 if(fila_factura==2){
 						 		strrutmandante	=		worksheet.Row( fila_factura ).Cell(1).Value.ToString();				
						   		// "RUT: 12.345.678-9" becomes " 12.345.678-9", which validar_rut
						   		// compares with the company's RUT, as the HTML path does.
						   		strrutmandante=strrutmandante.Replace("RUT","");
								strrutmandante=strrutmandante.Replace(":","");
								if(validar_rut(strrutmandante)==""){
									 connx.Close();
									 return "SIN RUT";
								}

						    }

					  //lista de datos

					  if(fila_factura>6)
						 {

							string fecha_emision="";
 							string nro_documento_cobro="";
							nro_documento_cobro=worksheet.Row( fila_factura ).Cell(1).Value.ToString();	
							// The first row whose column A does not parse as a number ends the
							// list, so totals or blank rows after the data are never read.
							if(!IsNumeric(nro_documento_cobro)) break;

								 try {
									// A cell that is not a date leaves the date empty instead of
									// failing the whole file.
									fecha_emision=	worksheet.Row( fila_factura ).Cell( 2 ).GetDateTime().ToString("dd-MM-yyyy");
									}
									catch (Exception) {
							   			fecha_emision="";
									}


							   string estado_dte=	worksheet.Row( fila_factura ).Cell( 3 ).Value.ToString();				
								string rut=	worksheet.Row( fila_factura ).Cell(5).Value.ToString();
								string razon_social=	worksheet.Row( fila_factura ).Cell(6).Value.ToString();
								// Column 8 goes out under the bruto tag, the same tag the HTML
								// path fills from its gross column.
								string strmontoneto=	worksheet.Row( fila_factura ).Cell(8).Value.ToString();
								string retenido=	worksheet.Row( fila_factura ).Cell(9).Value.ToString();
								string pagado=	worksheet.Row( fila_factura ).Cell(10).Value.ToString();
								string fecha_anulacion=	worksheet.Row( fila_factura ).Cell( 4 ).Value.ToString();	
								string soc=	worksheet.Row( fila_factura ).Cell(7).Value.ToString();

								agregar_fila(sb, nro_documento_cobro, fecha_emision, estado_dte, fecha_anulacion, rut, razon_social, soc, strmontoneto, retenido, pagado);

					  } //fin mayor a 6

					} //fin for

					sb.Append("[/tabla]");
					salida=sb.ToString();

					connx.Close();
					return salida;

      }



			



public string procesar_xls(		string strempresa,
										string strusuario,
										string strconexion ,
										string SaveLocation , 
  										string strfecha){

		gstrconexion=strconexion;
		ConnectToSql(strconexion);

		string strrutmandante="";

	      System.Text.StringBuilder sb = new System.Text.StringBuilder();
	      sb.Append("[tabla]");

		// Reads the first sheet of the Excel 97-2003 workbook, laid out as the .xlsx of
		// procesar_xlsx (row 1, the country, is not needed); the workbook is read whole, so the
		// stream is closed at once.
		System.IO.FileStream file = new System.IO.FileStream(SaveLocation, System.IO.FileMode.Open, System.IO.FileAccess.Read);
		var workbook= new NPOI.HSSF.UserModel.HSSFWorkbook(file);
		var sheet = workbook.GetSheetAt(0);
		file.Close();

		// NPOI counts rows and cells from 0; a missing row or cell reads as "".
		for (int fila_factura = 1; fila_factura <= sheet.LastRowNum + 1; ++fila_factura)
				 {
					NPOI.SS.UserModel.IRow row = sheet.GetRow(fila_factura - 1);
					Func<int, string> celda = columna => row?.GetCell(columna - 1)?.ToString() ?? "";

					  if(fila_factura==2){
						strrutmandante	=		celda(1);
						strrutmandante=strrutmandante.Replace("RUT","");
						strrutmandante=strrutmandante.Replace(":","");
						if(validar_rut(strrutmandante)==""){
							 connx.Close();
							 return "SIN RUT";
						}
					  }

					  if(fila_factura>6)
						 {
							string fecha_emision="";
							string nro_documento_cobro=celda(1);
							if(!IsNumeric(nro_documento_cobro)) break;

								 try {
									fecha_emision=	row.GetCell( 1 ).DateCellValue.Value.ToString("dd-MM-yyyy");
									}
									catch (Exception) {
										fecha_emision="";
									}

								agregar_fila(sb, nro_documento_cobro, fecha_emision, celda(3), celda(4), celda(5), celda(6), celda(7), celda(8), celda(9), celda(10));
						 }
				 }

		sb.Append("[/tabla]");
		connx.Close();
		return sb.ToString();
	}







		// Writes one receipt as a [fila], with the account that buscar_cuenta finds for its RUT.
		private void agregar_fila(System.Text.StringBuilder sb, string numfac, string fecha, string estado_dte, string fecha_anulacion, string rut, string razon_social, string soc, string bruto, string retenido, string pagado)
		{
			  // buscar_cuenta also sets auxiliar and centro2, which are empty when it finds no entry.
			  string cuenta = buscar_cuenta(rut, "RETENCIONES");

			  sb.Append("[fila]");
			  sb.Append("[numero]" + numfac + "[/numero]");
			  sb.Append("[fecha_anulacion]" + fecha_anulacion + "[/fecha_anulacion]");
			  sb.Append("[estado]" + estado_dte + "[/estado]");
			  sb.Append("[soc]" + soc + "[/soc]");
			  sb.Append("[fecha]" + fecha + "[/fecha]");
			  // The estado tag is written twice per row, as in every report, so all outputs keep one
			  // layout.
			  sb.Append("[estado]" + estado_dte + "[/estado]");
			  sb.Append("[rut]" + rut + "[/rut]");
			  sb.Append("[razon_social]" + razon_social + "[/razon_social]");
			  sb.Append("[bruto]" + bruto + "[/bruto]");
			  sb.Append("[retenido]" + retenido + "[/retenido]");
			  sb.Append("[pagado]" + pagado + "[/pagado]");
			  sb.Append("[cuenta]" + cuenta + "[/cuenta]");
			  sb.Append("[auxiliar]" + auxiliar + "[/auxiliar]");
			  sb.Append("[centro_costo]" + centro2 + "[/centro_costo]");
			  sb.Append("[/fila]");
		}


  public string validar_rut(string rut){
        string strnombre="";
        // Removes single quotes and "<p>" because the value comes straight from page text.
        rut=rut.Replace("'", "");
		rut=rut.Trim();
			rut=rut.Replace("<p>", "");
        System.Text.StringBuilder strsql = new System.Text.StringBuilder();
 		   strsql.Append(" select top 1 n_comercial from admempresa " );
		   // The company's RUT may be stored with or without dots, as buscar_cuenta allows.
		   strsql.Append(" where rut=? or rut=? " );
           string getxml=query(strsql.ToString() , connx , null, rut, rut.Replace(".",""));
           XmlDocument docn = new XmlDocument();
		   docn.LoadXml(getxml);
				XmlNodeList filan=  docn.SelectNodes("tabla/fila");
				foreach (XmlNode nodon in filan)
				{
				  strnombre=nodo_texto(nodon["n_comercial"], "t");
				}
		return strnombre;
  	}


		public string Val_Dato(string dato)
		{
			// Makes SQL literals: "" becomes null, and abc becomes 'abc'.
			if (dato=="") dato="null";
			else dato="'" + dato + "'";

			return dato;
		}



	public string fecha_amd2(string fecha)
		{
			// Text shorter than 5 characters is taken as no date.
			if (fecha.Length<5) fecha= "null";
			else fecha= "'" +  fecha  + "'";

			return fecha;
		}

		public string fecha_amd(string fecha)
		{
			// Turns dd-MM-yyyy into yyyyMMdd, so "05-10-2020" gives "20201005". Text shorter than 10
			// characters gives "".
			if (fecha.Length>9) fecha="" + fecha.Substring(6,4) + fecha.Substring(3,2)+ fecha.Substring(0,2);
			else fecha="";
			return fecha;
		}


	    private string update(string strsql ,System.Data.OleDb.OleDbConnection oconn, System.Data.OleDb.OleDbTransaction otrans){

			try
			{
				System.Data.OleDb.OleDbCommand  oled_com = new System.Data.OleDb.OleDbCommand(strsql, oconn);
				oled_com.Transaction = otrans;
				oled_com.ExecuteNonQuery();
				oled_com=null;
				return "OK";
			}
			catch (Exception ep)
			{
				// Returns the error message instead of throwing, so callers must check for "OK".
				return ep.Message;
			}
		}



		public  static string query(string strsql ,System.Data.OleDb.OleDbConnection oconn, System.Data.OleDb.OleDbTransaction otrans, params object[] valores)
		{
			try
			{

				System.Data.OleDb.OleDbCommand  oled_com = new System.Data.OleDb.OleDbCommand(strsql, oconn);
				oled_com.Transaction = otrans;
				// Each value binds to the next "?" of the statement.
				foreach (object valor in valores) oled_com.Parameters.AddWithValue("?", valor);

				System.Data.OleDb.OleDbDataAdapter  adp = new System.Data.OleDb.OleDbDataAdapter(oled_com);

				// The DataSet and table names give XML shaped as tabla/fila/column, which is what
				// validar_rut selects.
				System.Data.DataSet ds = new System.Data.DataSet("tabla");

				adp.Fill(ds, "fila");
				string xml = ds.GetXml();
				oled_com=null;
				ds = null;
				adp =null;
				return xml ;
			}
			catch (Exception ep)
			{
				throw ep;

			}
		}

        public string buscar_cuenta(string rut , string libro){
                string cuenta;
				cuenta="";
				centro=centro2=req_auxiliar=auxiliar="";
				if(rut!=""){
					System.Text.StringBuilder strsql2 = new System.Text.StringBuilder();
					// Takes the account data from the newest withholding voucher (by f_comp) for
					// this RUT, using only the first detail line (secuencia=1).
					strsql2.Append(" select top 1 ctd.centro, ctd.centro2 as centro_costo, ctcentros.req_auxiliar ,ctd.auxiliar ") ;
					strsql2.Append(" from ctccomprmm ctc ") ;
					strsql2.Append(" ,ctdcomprmm ctd ,ctmcentros ctcentros ") ;
					strsql2.Append(" where 1=1  ") ;
					strsql2.Append(" and ctcentros.centro= ctd.centro  ");
					strsql2.Append(" and ctd.empresa=ctc.empresa ");
					strsql2.Append(" and ctd.subsistema=ctc.subsistema ");
					strsql2.Append(" and ctd.f_comp=ctc.f_comp ");
					strsql2.Append(" and ctd.documento=ctc.documento ");
					strsql2.Append(" and ctd.num_docum=ctc.num_docum ");
					// OleDb binds "?" by position, so the AddWithValue calls must stay in the same
					// order as the placeholders.
					strsql2.Append(" and ctc.libro=? "); //Libro
					// Matches the RUT both as written and with the dots removed, since entries may
					// be stored either way.
					strsql2.Append(" and ( ctc.rut_persona=?   or  ctc.rut_persona=? )  ");
					strsql2.Append(" and ctd.secuencia=1 ");
					strsql2.Append(" order by ctc.f_comp desc " ) ;

					System.Data.OleDb.OleDbCommand command = new System.Data.OleDb.OleDbCommand(strsql2.ToString(), connx);
										command.CommandTimeout = 36000;
					command.Parameters.AddWithValue("@libro", libro);
					command.Parameters.AddWithValue("@rut", rut);
					command.Parameters.AddWithValue("@rut_sin_puntos", rut.Replace(".",""));
					using (System.Data.OleDb.OleDbDataReader reader = command.ExecuteReader())
					{
					// TOP 1 gives at most one row. With no row, the instance fields and cuenta
					// stay "".
					while (reader.Read())
					{
					   centro = reader["centro"].ToString();
					   centro2 = reader["centro_costo"].ToString();
					   req_auxiliar = reader["req_auxiliar"].ToString();
					   auxiliar = reader["auxiliar"].ToString();
					   // The account returned is the centro column of the detail line.
					   cuenta = centro;

					}//fin while
					}

				}

				//Codigo personalizados
   		        if(txtcodigo_cuenta1.Length>0) cuenta=txtcodigo_cuenta1;

					return cuenta;
				}


  public void ConnectToSql(string strruta) 
       {
  	   try 
	   {
	   	connx.ConnectionString=strruta;
        connx.Open();
            return;
	   }
      catch (Exception)
      {
      // A failed open is only written to the console; the next query then throws on the closed
      // connection.
      Console.Write("Failed to connect to data source");
      				// Close the connection.
					connx.Close();
     
      }
    }




	  public static bool IsNumeric(object Expression)
	  {
		    // Variable to collect the Return value of the TryParse method.
		    bool isNum;
		    // Define variable to collect out parameter of the TryParse method. If the conversion fails, the out parameter is zero.
		    double retNum;

		    // The TryParse method converts a string in a specified style and culture-specific format to its double-precision floating point number equivalent.
		    // The TryParse method does not generate an exception if the conversion fails. If the conversion passes, True is returned. If it does not, False is returned.
		    isNum = Double.TryParse(Convert.ToString(Expression), System.Globalization.NumberStyles.Any, System.Globalization.NumberFormatInfo.InvariantInfo, out retNum);
		    return  isNum;
	   }

	  public static string nodo_texto(XmlNode nodo ,string tipo)
	  {
		  string strvalor="";
		  if (nodo!=null) strvalor=nodo.InnerText ;
		  // Type "n" turns a missing or empty node into "0"; any other type returns "".
		  if (tipo=="n" && strvalor=="") strvalor="0";
		  return strvalor;

	  }  



	[STAThread]
	static void Main(string[] args)
	{
				//CONECCION BD
				string strconexion="Provider=Microsoft.Jet.OLEDB.4.0;Data Source=C:\\contabpro2010\\CURSOJUN.mdb";

				///PARA PROBAR MANDAR EL ARCHIVO
				string file = @"C:\PRUEBA_65\formato_nuevo_o.xls";

				// The report file and the connection string may be given as the first two arguments.
				if (args.Length > 0) file = args[0];
				if (args.Length > 1) strconexion = args[1];


 
				LeerExcelHonorariosAccess leer = new LeerExcelHonorariosAccess();
				leer.gstrempresa="8";

				string salida="";

				// An .xlsx is read as a workbook; any other file, the .xls example too, is the HTML export.
				if (file.EndsWith(".xlsx", StringComparison.OrdinalIgnoreCase)) salida=leer.procesar_xlsx("1" ,"1", strconexion ,file , "202010");
				else salida=leer.procesar("1" ,"1", strconexion ,file , "202010");
				Console.WriteLine(salida);


				Console.WriteLine(leer.strmensaje);
				Console.WriteLine(leer.strpagina);
				Console.WriteLine("FIN");
	}

}
}
