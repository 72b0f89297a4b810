/*
 * Tests that LeerExcelHonorariosAccess reads the same three receipts in Boletas from an HTML
 * report, an .xlsx workbook and an .xls workbook, and turns them into the Esperado table. Each
 * test builds a new SQLite database with Base and passes the connection string it returns. The
 * OleDb classes open that database through SQLite. Hoja writes one sheet layout for both workbook
 * libraries through a callback. Two tests capture Console output by replacing Console.Out.
 */
using System;
using System.IO;
using System.Reflection;
using ClosedXML.Excel;
using drasario;
using Microsoft.Data.Sqlite;
using NPOI.HSSF.UserModel;
using Xunit;

// One class, since LeerExcelHonorariosAccess keeps its connection in a static field.
public class LeerExcelHonorariosAccessTests
{
	/// <summary>
	/// Ten columns per receipt: number, date, state, cancellation date, RUT, name, Soc., gross,
	/// withheld, paid. Every format is built from these, so a changed value needs the same change
	/// in Esperado.
	/// </summary>
	static readonly string[][] Boletas =
	{
		new[] { "101", "05-10-2020", "VIGENTE", "", "12.345.678-9", "JUAN PEREZ", "N", "100000", "10750", "89250" },
		new[] { "102", "06-10-2020", "VIGENTE", "", "11.111.111-1", "ANA ROJAS", "N", "50000", "5375", "44625" },
		new[] { "103", "07-10-2020", "ANULADA", "08-10-2020", "9.876.543-2", "LUIS SOTO", "S", "20000", "2150", "17850" },
	};

	// The first payee's newer voucher gives 2120, the second has none, and the third is stored
	// without dots.
	const string Esperado = "[tabla]"
		+ "[fila][numero]101[/numero][fecha_anulacion][/fecha_anulacion][estado]VIGENTE[/estado][soc]N[/soc][fecha]05-10-2020[/fecha][estado]VIGENTE[/estado][rut]12.345.678-9[/rut][razon_social]JUAN PEREZ[/razon_social][bruto]100000[/bruto][retenido]10750[/retenido][pagado]89250[/pagado][cuenta]2120[/cuenta][auxiliar]AUX2[/auxiliar][centro_costo]CC2[/centro_costo][/fila]"
		+ "[fila][numero]102[/numero][fecha_anulacion][/fecha_anulacion][estado]VIGENTE[/estado][soc]N[/soc][fecha]06-10-2020[/fecha][estado]VIGENTE[/estado][rut]11.111.111-1[/rut][razon_social]ANA ROJAS[/razon_social][bruto]50000[/bruto][retenido]5375[/retenido][pagado]44625[/pagado][cuenta][/cuenta][auxiliar][/auxiliar][centro_costo][/centro_costo][/fila]"
		+ "[fila][numero]103[/numero][fecha_anulacion]08-10-2020[/fecha_anulacion][estado]ANULADA[/estado][soc]S[/soc][fecha]07-10-2020[/fecha][estado]ANULADA[/estado][rut]9.876.543-2[/rut][razon_social]LUIS SOTO[/razon_social][bruto]20000[/bruto][retenido]2150[/retenido][pagado]17850[/pagado][cuenta]2130[/cuenta][auxiliar][/auxiliar][centro_costo]CC3[/centro_costo][/fila]"
		+ "[/tabla]";

	// The company is stored with its RUT without dots, as the database may hold it.
	static string Base(string rut_empresa)
	{
		// A Guid name gives each call its own file, so tests never see each other's rows.
		string ruta = Path.Combine(Path.GetTempPath(), "drasario-" + Guid.NewGuid() + ".db");
		using (var conexion = new SqliteConnection("Data Source=" + ruta))
		{
			conexion.Open();
			var comando = conexion.CreateCommand();
			// The relative path is resolved against the current directory, so schema.sql must sit
			// in the test output directory. For 12.345.678-9 there are vouchers dated January and
			// June, and Esperado expects the June account 2120.
			comando.CommandText = File.ReadAllText("schema.sql") + @"
				insert into admempresa values ('EMPRESA DE PRUEBA', '" + rut_empresa + @"');
				insert into ctccomprmm values ('8', 'CT', '2020-01-10', 'BH', 1, 'RETENCIONES', '12.345.678-9');
				insert into ctdcomprmm values ('8', 'CT', '2020-01-10', 'BH', 1, 1, '2110', 'CC1', 'AUX1');
				insert into ctccomprmm values ('8', 'CT', '2020-06-30', 'BH', 2, 'RETENCIONES', '12.345.678-9');
				insert into ctdcomprmm values ('8', 'CT', '2020-06-30', 'BH', 2, 1, '2120', 'CC2', 'AUX2');
				insert into ctccomprmm values ('8', 'CT', '2020-07-01', 'BH', 3, 'RETENCIONES', '9876543-2');
				insert into ctdcomprmm values ('8', 'CT', '2020-07-01', 'BH', 3, 1, '2130', 'CC3', '');
				insert into ctmcentros values ('2110', 'S'), ('2120', 'S'), ('2130', 'N');";
			// Microsoft.Data.Sqlite runs every statement in the text, not just the first.
			comando.ExecuteNonQuery();
		}
		// OleDbConnection.Open reads only Data Source from this string and opens it as a SQLite
		// file.
		return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + ruta;
	}

	/// <summary>
	/// The second assertion in ProcesarLeeElInformeHtml passes a bare "Pagado" header, and procesar
	/// then returns an empty table.
	/// </summary>
	static string Html(string encabezado = "<strong>Pagado</strong>")
	{
		string ruta = Path.Combine(Path.GetTempPath(), "drasario-" + Guid.NewGuid() + ".html");
		// The report RUT 76.123.456-7 matches a company stored as "76123456-7" but not
		// "99999999-9".
		string texto = "<html><body><table>\n<tr><td colspan=\"10\">Contribuyente:EMPRESA DE PRUEBA<br>\nRUT : 76.123.456-7<p>\n"
			+ "<tr><td>N°</td><td>Fecha</td><td>Estado</td><td>Fecha Anulación</td><td>Rut</td><td>Nombre</td><td>Soc.</td><td>Brutos</td><td>Retenido</td><td>" + encabezado + "</td></tr>\n";
		foreach (string[] boleta in Boletas)
			texto += "<tr><td>" + string.Join("</td>\n\t<td>", boleta) + "</td></tr>\n";
		File.WriteAllText(ruta, texto + "</table>\n(*) Los valores totales no consideran los montos de las boletas anuladas.\n</body></html>\n");
		return ruta;
	}

	// Writes the report's rows into a sheet: the RUT line in row 2, the receipts from row 7 with
	// numbers and dates as such, then a totals row and a row that must not be read.
	static void Hoja(Action<int, int, object> celda)
	{
		celda(1, 1, "Chile");
		celda(2, 1, "RUT: 76.123.456-7");
		for (int fila = 0; fila < Boletas.Length; fila++)
			for (int columna = 0; columna < 10; columna++)
			{
				string valor = Boletas[fila][columna];
				// For example, "05-10-2020" becomes the DateTime 5 October 2020 and "100000"
				// becomes an int. "12.345.678-9" and "VIGENTE" stay strings because int.TryParse
				// fails on them.
				object dato = columna == 1 ? DateTime.ParseExact(valor, "dd-MM-yyyy", null) : int.TryParse(valor, out int numero) ? numero : valor;
				// Blank cancellation dates are not written at all, so those cells stay empty.
				if (valor != "") celda(fila + 7, columna + 1, dato);
			}
		celda(10, 1, "Totales");
		// A number in column 1, after the Totales row; Esperado has only 101 to 103, so reading
		// must stop before it.
		celda(11, 1, 104);
	}

	[Fact]
	public void ProcesarLeeElInformeHtml()
	{
		string salida = new LeerExcelHonorariosAccess().procesar("1", "1", Base("76123456-7"), Html(), "202010");
		Assert.Equal(Esperado, salida);
		// A report without the Pagado header has no receipts to read.
		Assert.Equal("[tabla][/tabla]", new LeerExcelHonorariosAccess().procesar("1", "1", Base("76123456-7"), Html("Pagado"), "202010"));
	}

	[Fact]
	public void InformeDeOtroContribuyenteDaSinRut()
	{
		// With a company RUT that differs from the report's, procesar returns "SIN RUT" instead of
		// a table.
		Assert.Equal("SIN RUT", new LeerExcelHonorariosAccess().procesar("1", "1", Base("99999999-9"), Html(), "202010"));
	}

	[Fact]
	public void MainLeeUnXlsx()
	{
		string ruta = Path.Combine(Path.GetTempPath(), "drasario-" + Guid.NewGuid() + ".xlsx");
		using (var libro = new XLWorkbook())
		{
			var hoja = libro.AddWorksheet("Boletas");
			// A DateTime is assigned as a date. XLCellValue.FromObject stores an int as a number
			// and a string as text.
			Hoja((fila, columna, dato) => hoja.Cell(fila, columna).Value = dato is DateTime fecha ? fecha : XLCellValue.FromObject(dato));
			libro.SaveAs(ruta);
		}
		var consola = new StringWriter();
		Console.SetOut(consola);
		// Main is non-public and static, so it is called by reflection; its arguments are the
		// workbook path and then the connection string.
		typeof(LeerExcelHonorariosAccess).GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, new object[] { new[] { ruta, Base("76123456-7") } });
		// Contains only requires the table to appear somewhere in what Main printed.
		Assert.Contains(Esperado, consola.ToString());
	}

	[Fact]
	public void ProcesarXlsLeeElLibro()
	{
		string ruta = Path.Combine(Path.GetTempPath(), "drasario-" + Guid.NewGuid() + ".xls");
		var libro = new HSSFWorkbook();
		var hoja = libro.CreateSheet("Boletas");
		var fechas = libro.CreateCellStyle();
		// An HSSF date is a number; this style is what marks those cells as dates.
		fechas.DataFormat = libro.CreateDataFormat().GetFormat("dd-mm-yyyy");
		Hoja((fila, columna, dato) =>
		{
			// NPOI counts rows and cells from zero while Hoja counts from one. GetRow gives null
			// until a row exists, so the first cell of each row creates it.
			var celda = (hoja.GetRow(fila - 1) ?? hoja.CreateRow(fila - 1)).CreateCell(columna - 1);
			if (dato is DateTime fecha) { celda.SetCellValue(fecha); celda.CellStyle = fechas; }
			else if (dato is int numero) celda.SetCellValue(numero);
			else celda.SetCellValue((string)dato);
		});
		using (var archivo = File.Create(ruta)) libro.Write(archivo);
		Assert.Equal(Esperado, new LeerExcelHonorariosAccess().procesar_xls("1", "1", Base("76123456-7"), ruta, "202010"));
	}

	[Fact]
	public void AyudantesYConexion()
	{
		var leer = new LeerExcelHonorariosAccess();
		Assert.Equal("null", leer.Val_Dato(""));
		Assert.Equal("'abc'", leer.Val_Dato("abc"));
		// Reorders dd-MM-yyyy into yyyyMMdd. An input too short for that, like "0510", gives "".
		Assert.Equal("20201005", leer.fecha_amd("05-10-2020"));
		Assert.Equal("", leer.fecha_amd("0510"));
		Assert.Equal("null", leer.fecha_amd2("2020"));
		Assert.Equal("'20201005'", leer.fecha_amd2("20201005"));
		Assert.True(LeerExcelHonorariosAccess.IsNumeric("1,234.5"));
		Assert.False(LeerExcelHonorariosAccess.IsNumeric("Totales"));
		// With a null node, kind "n" yields "0" and kind "t" yields "".
		Assert.Equal("0", LeerExcelHonorariosAccess.nodo_texto(null, "n"));
		Assert.Equal("", LeerExcelHonorariosAccess.nodo_texto(null, "t"));

		// This file never exists. OleDbConnection.Open uses ReadWrite mode, which does not create
		// it, so Open fails. The message is printed with no newline, and the file stays absent.
		string ruta = Path.Combine(Path.GetTempPath(), "drasario-no-existe.db");
		var consola = new StringWriter();
		Console.SetOut(consola);
		leer.ConnectToSql("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + ruta);
		Assert.Equal("Failed to connect to data source", consola.ToString());
		Assert.False(File.Exists(ruta));
	}
}
