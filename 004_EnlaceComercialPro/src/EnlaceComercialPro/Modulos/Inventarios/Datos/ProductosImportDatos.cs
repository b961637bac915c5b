/*
 * Reads and writes the product tables for a spreadsheet import. The caller opens a connection with
 * AbrirAsync, then uses the lookup methods to classify keys and check SAT codes, categories and
 * currencies. It then calls InsertarProductoAsync or ActualizarProductoAsync for each row, passing
 * the same SqlTransaction. Methods that take a key list send it in batches of 1000 through Lotes.
 * Across these queries, a DeletedOn earlier than 1900-01-01 counts as not deleted, the same as
 * null.
 */
using Dapper;
using EnlaceComercialPro.Modulos.Inventarios.Modelos;
using EnlaceComercialPro.Modulos.Inventarios.Servicios;
using Microsoft.Data.SqlClient;
using System.Globalization;

namespace EnlaceComercialPro.Modulos.Inventarios.Datos;

// Acceso a datos de la carga masiva de catálogo de productos (Excel con cabeceras del objeto Producto).
public static class ProductosImportDatos
{
	/// <summary>
	/// Returns an already opened connection; the caller owns it and must dispose it.
	/// </summary>
	public static async Task<SqlConnection> AbrirAsync(string cs)
	{ var c = new SqlConnection(cs); await c.OpenAsync(); return c; }

	// Columnas que el Excel permite actualizar del producto existente cuando traen valor.
	public static readonly HashSet<string> ColumnasActualizables = new(StringComparer.OrdinalIgnoreCase)
	{
		"ProductName","ProductDescription","Category1","Category2","Category3","Category4","BarCode","Unit",
		"UnitSale","UnitBuy","UnitFiscal","Waranty","ClaveProdServ","ClaveUnidad","ProductTypeID","PriceList",
		"CostPrice","PricePromo","QtyMinimum","ProductVolume","AvailableForSale","CanSaleNegative","NewProduct",
		"UseLot","UseSerialNumber","DiscontinuedOn","PricePromoValidFrom","PricePromoValidUntil","TaxTypeID","CurrencyID"
	};

	private const string SqlActuales = "\n            SELECT p.ProductID, p.ProductKey, p.ProductName, CAST(p.ProductDescription AS nvarchar(max)) AS ProductDescription,\n                   p.Category1, p.Category2, p.Category3, p.Category4, p.BarCode, p.Unit, p.UnitSale, p.UnitBuy, p.UnitFiscal, p.Waranty,\n                   p.ClaveProdServ, p.ClaveUnidad, CAST(ISNULL(p.ProductTypeID,0) AS int) AS ProductTypeID,\n                   p.PriceList, p.CostPrice, p.PricePromo, p.QtyMinimum, p.ProductVolume,\n                   CAST(p.AvailableForSale AS bit) AS AvailableForSale, CAST(p.CanSaleNegative AS bit) AS CanSaleNegative,\n                   CAST(p.NewProduct AS bit) AS NewProduct, CAST(p.ProductIsDemo AS bit) AS ProductIsDemo,\n                   CAST(p.UseLot AS bit) AS UseLot, CAST(p.UseSerialNumber AS bit) AS UseSerialNumber,\n                   p.DiscontinuedOn, p.PricePromoValidFrom, p.PricePromoValidUntil,\n                   CAST(p.TaxTypeID AS bigint) AS TaxTypeID, CAST(p.CurrencyID AS bigint) AS CurrencyID,\n                   CASE WHEN EXISTS (SELECT 1 FROM orgProductKardex k WITH(NOLOCK) WHERE k.ProductID = p.ProductID) THEN 1 ELSE 0 END AS Kardex,\n                   (SELECT COUNT(*) FROM orgProductComponent c WITH(NOLOCK) WHERE c.ProductID = p.ProductID) AS Componentes\n            FROM orgProduct p\n            WHERE p.ProductKey IN @keys AND (p.DeletedOn IS NULL OR p.DeletedOn < '1900-01-01')";

	/// <summary>
	/// Lists active products that are not deleted and have a name or a key. Because of the left
	/// join, a product with no provider link still passes the pp.DeletedOn test. A product with
	/// several active provider links comes back once per link.
	/// </summary>
	public static async Task<List<(long ProductID,string Key,string Nombre)>> NombresVivosAsync(SqlConnection db)
		=>(await db.QueryAsync<(long ProductID,string Key,string Nombre)>(
			@"SELECT p.ProductID,p.ProductKey,p.ProductName FROM orgProduct p WITH(NOLOCK)
LEFT JOIN orgProductProvider pp WITH(NOLOCK) ON pp.ProductID=p.ProductID AND ISNULL(pp.Status,0)=1
LEFT JOIN orgProvider v WITH(NOLOCK) ON v.ProviderID=pp.ProviderID
WHERE (p.Estatus IS NULL OR p.Estatus<>1) AND ISNULL(p.Status,0)=1
 AND (p.DeletedOn IS NULL OR p.DeletedOn < '1900-01-01') AND (pp.DeletedOn IS NULL OR pp.DeletedOn < '1900-01-01')
 AND (p.ProductName IS NOT NULL OR p.ProductKey IS NOT NULL)")).ToList();

	/// <summary>
	/// Builds the two defaults with separate queries. A query that returns null yields an empty
	/// string, never null.
	/// </summary>
	public static async Task<DefaultsImport> DefaultsAsync(SqlConnection db){
		var d=new DefaultsImport();
		// Starts from the built-in code and replaces it with ProductTypeSATClave of the product
		// type named by the first live calAttribut row for ModuleID 4, or type 1 if there is none.
		// COALESCE and the unchanged variable keep the built-in code when the column is null or no
		// type row matches.
		d.ClaveProdServ=await db.ExecuteScalarAsync<string>(@"DECLARE @clave nvarchar(20)='01010101'
SELECT @clave = COALESCE(ProductTypeSATClave,@clave) FROM cfgProductType WHERE ProductTypeID =
 ISNULL((SELECT TOP 1 TypeProduct FROM calAttribut WITH(NOLOCK) WHERE ModuleID=4 AND (DeletedOn IS NULL OR DeletedOn < '1900-01-01')),1)
SELECT ISNULL(@clave,'01010101')") ?? "";
		// Takes the tax type pointed to by TaxTypeIDPurchase of the first live 'SaldoClientes'
		// account row, ordered by MainReference. If that tax type is deleted or missing, the
		// result is empty.
		d.Impuesto=await db.ExecuteScalarAsync<string>(@"SELECT TOP 1 Name FROM finTaxType WITH(NOLOCK)
WHERE (DeletedOn IS NULL OR DeletedOn < '1900-01-01') AND TaxTypeID =
 (SELECT TOP 1 TaxTypeIDPurchase FROM finAccountPlan WITH(NOLOCK) WHERE AccountIdentifier='SaldoClientes'
  AND (DeletedOn IS NULL OR DeletedOn < '1900-01-01') ORDER BY MainReference)") ?? "";
		return d;
	}

	// Todas las claves que existen (vivas o eliminadas).
	public static async Task<HashSet<string>> TodasLasClavesAsync(SqlConnection db)
	{
		// Includes deleted products. Matching ignores case, so "abc1" and "ABC1" count as the same
		// key.
		var existentes=new HashSet<string>(await db.QueryAsync<string>("SELECT ProductKey FROM orgProduct WITH(NOLOCK) WHERE ProductKey IS NOT NULL"),StringComparer.OrdinalIgnoreCase);
		return existentes;
	}

	// Claves del Excel que existen sin borrar, en bloques.
	public static async Task<HashSet<string>> ClavesVivasAsync(SqlConnection db, List<string> keys)
	{var r=new HashSet<string>(StringComparer.OrdinalIgnoreCase);foreach(var lote in Lotes(keys,1000))r.UnionWith(await db.QueryAsync<string>("SELECT ProductKey FROM orgProduct WITH(NOLOCK) WHERE ProductKey IN @keys AND (DeletedOn IS NULL OR DeletedOn < '1900-01-01')",new{keys=lote}));return r;}

	/// <summary>
	/// Turns null, empty or whitespace-only text into null; any other text is trimmed.
	/// </summary>
	internal static string Limpiar(string s) => string.IsNullOrWhiteSpace(s) ? null : s.Trim();

	// Monedas por clave ISO y por código SAT.
	public static async Task<Dictionary<string,long>> MonedasAsync(SqlConnection db, SqlTransaction tx)
	{
		// ISNULL turns a missing SAT code into an empty string, which the loop below skips.
		var rows=await db.QueryAsync<(long ID,string ISO,string SAT)>(@"SELECT MonedaID,LTRIM(RTRIM(MonedaISO)) ISO,LTRIM(RTRIM(ISNULL(CodigoSAT,''))) SAT FROM satMoneda WITH(NOLOCK) WHERE ISNULL(Status,0)=1 AND (DeletedOn IS NULL OR DeletedOn < '1900-01-01')",transaction:tx);
		var mon=new Dictionary<string,long>(StringComparer.OrdinalIgnoreCase);
		// Indexes each currency under both its ISO key and its SAT code. TryAdd keeps the first ID
		// seen, so if one currency's SAT code equals another's ISO key, the earlier row owns that
		// key. A row whose ISO key and SAT code are equal adds a single entry.
		foreach(var r in rows){if(r.ISO.Trim().Length>0)mon.TryAdd(r.ISO.Trim(),r.ID);if(r.SAT.Trim().Length>0)mon.TryAdd(r.SAT.Trim(),r.ID);}
		return mon;
	}

	// Productos existentes por clave, en bloques; con bloquear=true toma bloqueo de actualización por fila.
	public static async Task<Dictionary<string,List<ProductoImportActual>>> ActualesAsync(SqlConnection db, List<string> keys, SqlTransaction tx, bool bloquear)
	{
		var por=new Dictionary<string,List<ProductoImportActual>>(StringComparer.OrdinalIgnoreCase);
		string sql=bloquear?"SELECT ProductID,ProductKey,Kardex,Componentes FROM orgProduct WITH(UPDLOCK,ROWLOCK) WHERE ProductKey IN @keys":"SELECT ProductID,ProductKey,Kardex,Componentes FROM orgProduct WITH(NOLOCK) WHERE ProductKey IN @keys";
		// Groups rows by trimmed key, and a null key becomes "". A list is kept per key because
		// the query does not filter out deleted rows, so several rows can share one key.
		foreach(var lote in Lotes(keys,1000)){var rows=await db.QueryAsync<ProductoImportActual>(sql,new{keys=lote},transaction:tx);foreach(var r in rows){var k=(r.ProductKey??"").Trim();if(!por.TryGetValue(k,out var l))por[k]=l=new();l.Add(r);}}
		return por;
	}

	public static async Task<List<string>> ClavesEliminadasAsync(SqlConnection db, List<string> keys)
	{var r=new List<string>();foreach(var lote in Lotes(keys,1000))r.AddRange(await db.QueryAsync<string>("SELECT ProductKey FROM orgProduct WITH(NOLOCK) WHERE ProductKey IN @keys AND (DeletedOn IS NULL OR DeletedOn < '1900-01-01')",new{keys=lote}));return r;}

	/// <summary>
	/// Runs inside tx with update-lock hints, so the keys it returns belong to rows read under that
	/// transaction.
	/// </summary>
	public static async Task<HashSet<string>> ClavesBloqueadasAsync(SqlConnection db, List<string> keys, SqlTransaction tx)
	{var r=new HashSet<string>(StringComparer.OrdinalIgnoreCase);foreach(var lote in Lotes(keys,1000))r.UnionWith(await db.QueryAsync<string>("SELECT ProductKey FROM orgProduct WITH(UPDLOCK,ROWLOCK) WHERE ProductKey IN @keys",new{keys=lote},transaction:tx));return r;}

	/// <summary>
	/// The nullable read plus ?? 0 make the result 0 when no value is found.
	/// </summary>
	public static async Task<long> MonedaEmpresaAsync(SqlConnection db, SqlTransaction tx)=>await db.ExecuteScalarAsync<long?>("SELECT ISNULL(MAX(CAST(Valor AS bigint)),0) FROM catParamGen WITH(NOLOCK) WHERE ParGen = 'Ventas - Moneda'",transaction:tx)??0;

	public static async Task<(HashSet<string> Numericas,HashSet<string> Todas)> ClavesSatValidasAsync(SqlConnection db, IEnumerable<ImportRow> rows, SqlTransaction tx)
	{
		// Keeps only distinct 8-character values that are all digits. NumberStyles.None rejects
		// signs and inner spaces: "50111500" passes, while "5011150A" and "+5011150" do not.
		var cps=rows.Select(r=>(r.ClaveProdServ??"").Trim()).Where(c=>c.Length==8&&int.TryParse(c,NumberStyles.None,CultureInfo.InvariantCulture,out _)).Distinct().ToList();
		// Unit codes are trimmed and upper-cased before the length check, so " h87 " becomes
		// "H87". InsertarProductoAsync stores the same form, so a validated code matches the
		// stored one.
		var ums=rows.Select(r=>string.IsNullOrWhiteSpace(r.ClaveUnidad)?"":r.ClaveUnidad.Trim().ToUpperInvariant()).Where(c=>c.Length==3).Distinct().ToList();
		var numericas=new HashSet<string>(StringComparer.OrdinalIgnoreCase);
		var todas=new HashSet<string>(StringComparer.OrdinalIgnoreCase);
		// Numericas gets the product-service codes found in cfgProductType, and Todas gets the
		// unit codes found. If no row has a candidate code, Lotes yields nothing and no query
		// runs.
		foreach(var lote in Lotes(cps,1000)) numericas.UnionWith(await db.QueryAsync<string>("SELECT ProductTypeSATClave FROM cfgProductType WITH(NOLOCK) WHERE ProductTypeSATClave IN @b",new{b=lote},transaction:tx));
		foreach(var lote in Lotes(ums,1000)) todas.UnionWith(await db.QueryAsync<string>("SELECT ClaveUnidad FROM SATUnidadMedida WITH(NOLOCK) WHERE ClaveUnidad IN @b AND (DeletedOn IS NULL OR DeletedOn < '1900-01-01')",new{b=lote},transaction:tx));
		return (numericas,todas);
	}

	/// <summary>
	/// Returns category names as a case-insensitive set, so the caller can test a spreadsheet value
	/// before inserting it.
	/// </summary>
	public static async Task<HashSet<string>> Categorias1Async(SqlConnection db, SqlTransaction tx)=>new HashSet<string>(await db.QueryAsync<string>("SELECT Category1Name FROM catCategory1 WITH(NOLOCK) WHERE (DeletedOn IS NULL OR DeletedOn < '1900-01-01')",transaction:tx),StringComparer.OrdinalIgnoreCase);

	public static async Task<HashSet<string>> Categorias2Async(SqlConnection db, SqlTransaction tx)=>new HashSet<string>(await db.QueryAsync<string>("SELECT Category2Name FROM catCategory2 WITH(NOLOCK) WHERE (DeletedOn IS NULL OR DeletedOn < '1900-01-01')",transaction:tx),StringComparer.OrdinalIgnoreCase);

	/// <summary>
	/// Adds a category with Status 1, Sort 0 and an empty Info.
	/// </summary>
	public static Task InsertarCategoria1Async(SqlConnection db, SqlTransaction tx, string cat)=>db.ExecuteAsync("INSERT INTO catCategory1(Category1Name, Status, Sort, Info) VALUES (@cat,1,0,'')",new{cat},tx);

	public static Task InsertarCategoria2Async(SqlConnection db, SqlTransaction tx, string cat2)=>db.ExecuteAsync("INSERT INTO catCategory2(Category2Name, Status, Sort, Info) VALUES (@cat2,1,0,'')",new{cat2},tx);

	public static async Task ActualizarProductoAsync(SqlConnection db, SqlTransaction tx, long productId, IReadOnlyDictionary<string,object> set)
	{
		// Column names are joined into the SQL text directly, so every key must be on the
		// ColumnasActualizables list. One unknown key rejects the whole update before anything is
		// sent.
		if(set.Keys.Any(k=>!ColumnasActualizables.Contains(k)))throw new InvalidOperationException("Columna de producto no permitida en importación.");
		var cols=new List<string>();
		var p=new DynamicParameters();p.Add("@ProductID",productId);
		// Values are numbered in iteration order. For example, {ProductName, CostPrice} gives "SET
		// ProductName=@v0,CostPrice=@v1". The set must have at least one entry, because an empty
		// set leaves nothing after SET and SQL Server rejects the statement.
		int i=0;
		foreach(var kv in set)
		{ var prm="@v"+i; cols.Add(kv.Key+"="+prm); p.Add(prm,kv.Value); i++; }
		await db.ExecuteAsync("UPDATE orgProduct SET "+string.Join(",",cols)+" WHERE ProductID=@ProductID",p,tx);
	}

	/// <summary>
	/// Fills missing text with "" and a missing Unit with "pz". Missing QtyMinimum and
	/// ProductVolume become 0. PriceFixed is always 0 and TypeChangeValue always 1. The tax ID,
	/// rate and currency come from the caller. SCOPE_IDENTITY in the same batch returns the new
	/// ProductID created by this insert.
	/// </summary>
	public static Task<long> InsertarProductoAsync(SqlConnection db, SqlTransaction tx, ImportRow r, long taxTypeId, decimal tasa, long monedaId)
		=>db.ExecuteScalarAsync<long>(
@"INSERT INTO orgProduct(ProductKey,ProductName,ProductDescription,Category1,BarCode,Unit,ProductTypeID,PriceList,CostPrice,PricePromo,
 ClaveProdServ,ClaveUnidad,AvailableForSale,CanSaleNegative,PriceFixed,TaxTypeID,TaxPercentaje,CurrencyID,TypeChangeValue,
 Category2,Category3,Category4,UnitSale,UnitBuy,UnitFiscal,QtyMinimum,ProductVolume,Waranty,NewProduct,ProductIsDemo,
 UseLot,UseSerialNumber,DiscontinuedOn,PricePromoValidFrom,PricePromoValidUntil)
VALUES (@ProductKey,@ProductName,@ProductDescription,@Category1,@BarCode,@Unit,@ProductTypeID,@PriceList,@CostPrice,@PricePromo,
 @ClaveProdServ,@ClaveUnidad,@AvailableForSale,@CanSaleNegative,0,@TaxTypeID,@TaxPerc,@CurrencyID,1,
 @Category2,@Category3,@Category4,@UnitSale,@UnitBuy,@UnitFiscal,@QtyMinimum,@ProductVolume,@Waranty,@NewProduct,@ProductIsDemo,
 @UseLot,@UseSerialNumber,@DiscontinuedOn,@PricePromoValidFrom,@PricePromoValidUntil);
SELECT CAST(SCOPE_IDENTITY() AS bigint);",new{
 r.ProductKey,r.ProductName,ProductDescription=r.ProductDescription??"",Category1=r.Category1??"",BarCode=r.BarCode??"",Unit=r.Unit??"pz",
 r.ProductTypeID,r.PriceList,r.CostPrice,r.PricePromo,ClaveProdServ=(r.ClaveProdServ??"").Trim(),
 ClaveUnidad=string.IsNullOrWhiteSpace(r.ClaveUnidad)?"":r.ClaveUnidad.Trim().ToUpperInvariant(),r.AvailableForSale,r.CanSaleNegative,
 ProductIsService=r.ProductTypeID==4,TaxTypeID=taxTypeId,TaxPerc=(double)tasa,CurrencyID=monedaId,
 Category2=r.Category2??"",Category3=r.Category3??"",Category4=r.Category4??"",UnitSale=r.UnitSale??"",UnitBuy=r.UnitBuy??"",UnitFiscal=r.UnitFiscal??"",
 QtyMinimum=(double)r.QtyMinimum,ProductVolume=(double)r.ProductVolume,Waranty=r.Waranty??"",r.NewProduct,r.ProductIsDemo,
 r.UseLot,r.UseSerialNumber,r.DiscontinuedOn,r.PricePromoValidFrom,r.PricePromoValidUntil},tx);

	/// <summary>
	/// Yields consecutive slices of up to tam items, so 2500 keys become slices of 1000, 1000 and
	/// 500. An empty list yields none. tam must be positive, since 0 never advances i.
	/// </summary>
	private static IEnumerable<List<string>> Lotes(List<string> items, int tam)
	{
		for(int i=0;i<items.Count;i+=tam) yield return items.GetRange(i,Math.Min(tam,items.Count-i));
	}
}
