/*
 * Static data-access helpers that run SQL through Dapper on a caller-supplied IDbConnection, each
 * call taking ids and values from the mobile app and binding them as named parameters. Apart from
 * the shared expense SELECT, every command text is built by passing string literals through T, and
 * some commands are joined from several pieces in a fixed order. The class holds no state and does
 * not open, close or dispose the connection, so calls can be made in any order on an open
 * connection. Single-row reads return null or zero when nothing matches, and list reads are copied
 * into a List before returning.
 */
using System.Linq;
using Dapper;
using EnlaceComercialPro.Modulos.Tms.Modelos;

namespace EnlaceComercialPro.Modulos.Tms.Datos;

public static class TmsChoferMovilDatos
{
    private const string SqlGastoApp = @"
                SELECT TOP 200 g.Id, g.ViajeId, g.Fecha, g.CreatedAt, g.Concepto, g.Descripcion, g.Importe, ISNULL(g.Conciliado,0) AS Conciliado,
                       ISNULL(g.Aprobado,0) AS Aprobado, g.LiquidacionId, u.PlacaVM AS UnidadPlaca,
                       CASE WHEN g.ViajeId = 0 THEN N'Gasto de unidad' ELSE ISNULL(v.Origen,'') + N' → ' + ISNULL(v.Destino,'') END AS Ruta,
                       CAST(CASE WHEN ISNULL(g.AdjuntoUrl,'') <> '' THEN 1 ELSE 0 END AS bit) AS TieneFoto
                  FROM dbo.ECP_TMS_GastoReal g
                  LEFT JOIN dbo.ECP_TMS_Viaje v ON v.Id = g.ViajeId
                  LEFT JOIN dbo.ECP_TMS_Unidad u ON u.Id = g.UnidadId
                 WHERE g.OperadorId = @op AND g.DeletedAt IS NULL AND ";

    public static Task<MovilChViaje?> ViajeDelOperadorAsync(System.Data.IDbConnection db, int operadorId, int viajeId) =>
        db.QueryFirstOrDefaultAsync<MovilChViaje>(T("WTB7EQM4CT41GU5RBRKNl+k5RoSSjjN57A/oIox5HmEA3BqeSKy1q1koN/xiN7jUcF+Q8IB1AigZKZVGR66XGn2KSHPFiADg8CXqUFDtczc5FgoNYr0c+NEAK6UOMRq9ZZBhR/Hh6vrPzGnYcxu9e5+zZNWU4Q+gb0yViEvogKvttuuhN9G9Gy2lKORqUqPFyD/HvvTWQffUJWniRJHfO4CfAkGbhxuSc3FkJ8as7Zf1fxNBSpu4iyu80A+62r109NSlbaC0l4QpnM8JWdaVKfsqyQ9DXbnvhNYZXKQLnzQFbBlgg/7exLQaCgJlTVvI1YMrbeUX7ng0hfmHEj4eGOdvzZpsownaRjOQAC6TwZap93tagcSSYZqzW+HQB8pqvw6PgksAvG8yo7r1Js3+RbYsr+LdyOldLzVu4vUBS+NBOIifJhyj8wLPkZ9AYzQ977E="), new { id = viajeId, op = operadorId });

    public static Task<MovilChOperador?> OperadorActivoAsync(System.Data.IDbConnection db, int operadorId) =>
        db.QueryFirstOrDefaultAsync<MovilChOperador>(T("Wbln//ESGEIp9k1BuDIZyJ81po4WVSN40xBnnWaNEWO+HcBZXQIGX4URHaE9uDY+F2q/jwfuf4hmoL4CTV8CrgSJ+JYBSBgW0+G2fIFcmXIgzh/iMckKLYWcjsKOUfUnzu5qgn0Ht2+H8eA8u1dpM8uULWrSZ4dCW3fmfYQNlWRG3SPx03rsctmKaY/VkSzaseQucID2hmgcgEIJy/HS4QggbnjAPFCScHj5T05+Mq7/qsBHXW9Q8I9ZuPtPTFPeeT9uGfOYQbbw0nV6v8mOl7zNkaW1NJ0sUipqCJO4F1jpGv/2H+0="), new { op = operadorId });

    /// <summary>
    /// ToList materializes the rows so the caller gets a concrete list that no longer depends on
    /// the open reader.
    /// </summary>
    public static async Task<List<MovilChViaje>> ViajesAbiertosAsync(System.Data.IDbConnection db, int operadorId) =>
        (await db.QueryAsync<MovilChViaje>(T("V/pkpwF5h023XcywCh/RGZQAQXFBhxlC3iSuVV0kmS7K9Yln2Px5qYWXf34UXSVbnAZy4DGcA9QFjSOrIGlkvcA2FZw2IdgvJu5c9lWUoHK0r1gm3R5PAbXkQhEnX17evqWfqhEUZGyF+M4bHRJDcHzFn76BrKgIthL553AW16l35gvmh14S6s7X6AV40mIfKsYtiMkTUH3mzwBzFARXyOXGwR0Y5wuJ5BLeBwIAYafeIU9hsgA5F7XbOWSc1Gt9cuoKKSpEdZ6NWIsI2nbk9Im01RCjpK/KoR7pooSQZzX85NKub+KRPsc6mMTL1z6i1E+XxAH241eeNeLqTkftd4aEFzU7OZnnOkSQQSCHkxUsVRVRRjw9/eout81pXSq8mulj/w3/tjpY1o/K31JjgcPRwLKC4Z9l062WWhCmRlEUBsVWT//RbREIE4eUTAKnPxFFH7ciS7HePwiGKIeJuzYHv1OwXMw5QkU1tnMk1htgh7LOTA9cxH5QLLDMrIC63kD+6/RQ8DEuQ6uOWoAJ0zeyhmuFBTk5O2yUxm7xsJUCnZKnjWj2L+SNZitXmX2yiGJlzadR+nIt8Kauj/kDR/5neKBxjpy+9xkgQjS4HYnHZcOAFM/ZoDHXWugT7mwmt/eXfaJx+C9WGbTaSCvbknHO+5NFw8x9ipAn+c="), new { op = operadorId })).ToList();

    /// <summary>
    /// Passes null parameters, so the result is the same for every caller and the command text must
    /// not reference any @ parameter.
    /// </summary>
    public static async Task<List<MovilChUnidad>> UnidadesActivasAsync(System.Data.IDbConnection db) =>
        (await db.QueryAsync<MovilChUnidad>(T("dk2EUIilMwRdKUVFWs9NFMp7o5ky4TVxE+d8kNRwwR/KAV16T6PVBK0TR+quj+MWlnXHABXo/1X9h4IwiFl6il2XkzqM7v/Kr8gASJDGH1jZA3BcX9fbQL8qEQjSnf+f8Pxl4j0fl8d9HLyMBv30yoO04obqkJqZyxQNSTjldL/qRToQ6mihLmY+K6SuyD+hPBzBQd05KqjJ4Ay9Rz7BDnMI2AwrvqukFvAPzg9sGvaRIAWRgMIGrKW8uqon+O0Wm/6jJP0LZnQ3IIRLP1rTE1UBGCq8W9zxI41uDz9GpYKsVoKOMU3pTqLGmWxo1eocWWaJJ7B046+uxtty/3fi7Dy1FeSH6Crj+jXvJb4+JJ5TNYuNsI3/p7hLP6eActfJifCTuDIwz9Sj6GObTLTP0ctOhTm0AZb9J0P9f+0oSROlDUu38N6w96CubDNl3I/qIk2sk5XCRBcQDJ/cXhy/COokxBL0qS3oF192pOy5DTJXGs0F6/61HZBs1PoArZ4kdjU9MdPrvfF5biTQYe/Zyri0cEhEjo/X/acv+nG2ryuQxacmCL8ycF0yCAE9juFIuxOGzA1z4GGu1oWD7km29us+71EkJIsmCiC3WmSIfStNrmU8issayYID6K2qP12/CYbgJIZsb0mh0Ycr0idPSjEupSPRMajom+TFvjeW+83aKbXaM47ppaXKpT2J2xvF6G++XBKmucsnK2WCmT3XICSJL6NpIp6gEW4zXsn3nYHNOCOyOrWDMGzDfTT7odGYB64G/36K0jKIDDptiUCxD09e3Gsop2kYPw4L5nlCWTLl1d03Z+H0X4Yj+ZNOVch/drLLgcgw83YthnokGBEDQrSNM2zeUsalI04GwDwfMrCHwcYpqC1Jf7dWUswfz+615ZeIkVGm2B"), null)).ToList();

    public static Task<MovilChDestino?> DestinoAsync(System.Data.IDbConnection db, long ubicacionId) =>
        db.QueryFirstOrDefaultAsync<MovilChDestino>(T("An1RRc1VIDa1bsF5eQ2ADJEueFKApR+YiFCfGsHhOlJpZuakV7YXm959zUr6RFktc5DPFPtqZN4TN9ZYawujelFCSqkooLA+l1uxO/YM49xbHCUmuvNiBhaRg/IL34cIFLXzTe2Nb13BYH3y0VKCgPZOOXP8Q5rVLpUzv049zm3PazlNhicaiSr9WOC4D4IKe3FHN7fXgkFzJfQYpTeHIIAtONK7uXFxSsq/Hy4ExKiw9aphL6LAKhAb61cLHBGjOA=="), new { id = ubicacionId });

    public static async Task<List<MovilChEvento>> EventosAsync(System.Data.IDbConnection db, int viajeId) =>
        (await db.QueryAsync<MovilChEvento>(T("Gew4n1VYywkA/lo4G4zJoBFJX44eKmC1mVdfeT6gUTJx4nvPKlSdQV2cpiW0cO1/04PfEQlz3SB1ylKmNQlZKAUFJF3DljxNTcjkPrRf73hCKz30jCM29SA0Wm/KyrAwDNpJqkldgEGWaX6wSk08dyhXjkMh+uZSq7OrqLa7Pa1U2pgub7TLtMwN4kBCOUrxGrmm1p7FheHCVx0wO2SYpLCel6bdl8uUzcNt1Ltnj+u7OPuOfNk4Jz3LS02IBxc5GQ=="), new { v = viajeId })).ToList();

    public static Task<int> EventoRecienteAsync(System.Data.IDbConnection db, int viajeId, string tipo) =>
        db.ExecuteScalarAsync<int>(T("CV4aZNMlRNGw/J4DIFwYKz4PE+vI/GozWhHq72t6kRm1q9iXewcsR71G01ABVCCMJ49+EoPa2Nu2swxalE3E5uYco4Y16gk5Lt/T1L6siyL7kz7KvDbw+y319/J5CUu7QX9IunZALtOSOVraoEHNVxBfGdQVJrSYInSy5yOnvSDjqhYAk9nj7Ndyrz9/OsjpetOV+87/ZQ=="), new { v = viajeId, t = tipo });

    public static Task<int> InsertarEventoAsync(System.Data.IDbConnection db, int viajeId, int operadorId, string tipo,
        decimal? lat, decimal? lng, decimal? precisionM, DateTime? fechaDispositivo) =>
        db.ExecuteScalarAsync<int>(T("8e65W08Ls+Jk/JfIP/4Lo8HKps/GIJOviiiLsFXDU29uJ8uqIoiP4ZSqdwdxDecZaON7gS+71pL5FQH7aaqTLR2IDGvJUD7C/4jhyBlKF1ei0uIp0/8O2d5VCaVUiwKNJFiuoA/nHa8K1lyBFfRXo7JUPLaracD0vgLa5dex2MON4asrZ/vSdZrmMP+zI4fWo7KipWmZObm6mJz7ANHdKfHVLykIK4a+G7F2eGuYzyzhlKO7oWJFtJwvo8/xoBaElhEXLE/swOLzWe3Ivi2fkRzXnw3g2DADkX9SEXqlrMDsaFWP3lkdwdXyYzNtu/UD728EViJGHDUUWnhxeS9UcOhOFahQ7LjRpTVumKIfOibwNa2ce1E4sthv4F9SCDAyztm2lAopB65Ws6MFQ1ykw59/mPK6mqUtncQkBJHX8b9Ek6j6WarhApFJoYSjU3Z71eIoxWMnZu1Eqp+YkdclAdC7B0SRiqRpDS+x1oMjVGl5+cIVNv5nmrYe/gBvbwe1RMohdy3BvtWFrRpLMWDDWakR91fNz/E62FS/1I6VbafSQ1Pd/30qgU9zm6xIxPFFuCyl9wTa3a8wMVMZk/WbfSVcpHFFaSAe9L39kp3ZHgAIw89qoFGaZzKXfY7IIO7yybrgPBNofU1YSKWpiAF3stYb24vhwtKa4kMYr97OAlm1nbxm9GNFIJEgDKlhnWxJLQou0JHBllxqq9nUQaiTG+H/tiC8tLm3tVPAB01B8W39CHFMV9pjfZg/VJx")
            + nsr.Tdg(0x40) + T("odLyT3z5JiBTXRMqBt8/RXRf7BWNVMXaQXR8RBD/M6bV7wOn2NC8d0xkIfjrx22Dzm9y1Iftl+qvSL6xJ2ouxVLT7lhMU4WtdgOFyPh6NXP2dnQuzG4CVCDQKLSt18VIxe9q/5o9jIUaSMaD6+LdkQks5la5h9tF63qhpbCblnlyM5P5luBmz3N7p3H/HKkRlPFyZbLCk7/AGx7/tzAPTXAfQuYkuPDaHx4Ag1zcDMy8ROMj1R0Qck2HIIk+c0b4ep3DJdGf+ZnCELnRPXEvEvhd0kbQto9/VyGF5+z7lMHEolRH5Wa1SIFQETLvKNEjZ3niO+O31tpp9OqN7RIRq8aYG0c4zLjYzp3sHVHiE2i3wuwe7/f9tBjAFIU4dmdhJiZDo3ShDPOVT71LCBCNp3idZuE6oXWqdSm8VaHoWWNcTo3XPQqpYztCfYviahu+/XWD2yrOqX5ukb5TCz94X55s6dN0kXa6WTuZ4MEeu5Mq3kV2LhOKMv+weEzxwABArLBQUlzxc2GQHutw4JgCguWnoFG3siLo4yeispVy+m2MMsdzlQvAh69KAxSMO75cIRlKSdEqWpMEMe3uxezjE+NJ+EuestX3ip71PTRTREe79e81MAqo+Mt1poXzTbYIf6imx3vJNmXY4CmNP4RLk0jGiLtpraU4pRavD0rSGdIprAL7eofIZL40Q7jo6VMh2HNKV3f0FU0FQTLZPVDjVOu/0hd1R2735eWMjN8GfnB8ewD95Im")
            + nsr.Tdg(0x504f) + nsr.Mca(0x02) + T("7IenhjbUCQPDezoMgkiJg17pxXam7TqsG+kUS0WYatVl5YFPsqIVGVC1FpKgC18aMpvke26mnoTK"), new { v = viajeId, op = operadorId, t = tipo, lat, lng, pr = precisionM, f = fechaDispositivo });

    public static Task<int> GastoPorClaveAsync(System.Data.IDbConnection db, int operadorId, string clave) =>
        db.ExecuteScalarAsync<int>(T("5Akn6+bU/GnSlU/PSECWCYNE6wVVwcGtnTnbvqSb18qbKA4chk8h9H2CTrJPhW/WYx/DwCEXjGrO1LMaNuWRWYUow1LV7p9SWG8YdbOh5VuYKZ3ZHNpTn8+/5vZwvdWSTWLg6OF/eF3c8YKhrn0b8pOSBV4FI32lMhKSok3YYzv08IcsHSc2qtH8MOK3qwkUhgajKAmUH7g="), new { op = operadorId, n = Despacho.TextoDeTresTextos(T("Gi9zrseN/ttaqmM0r8X1n/z0UKNueAmw60q/pNIk6XCx5A40dXFW0rk5SpWgOaHojBx4p88JB/Hk"), clave, T("oUa4UEkBwxBHuMACvyZoTVkdSaLhXUSrBbw/yc5f4vHlNZ1GZoRLRG0rElmunVEx"), 0) });

    /// <summary>
    /// The unit is active exactly when the scalar is greater than zero. Because a missing or NULL
    /// scalar reads as 0, no match gives false.
    /// </summary>
    public static async Task<bool> UnidadActivaAsync(System.Data.IDbConnection db, int unidadId) =>
        await db.ExecuteScalarAsync<int>(T("Cc/RpXDuvAkKChSrcrOAIQHbwkk7/dNChdhGPBaiLOwlLfXtTWHQW9rY8jIAnnKNwaBdYRUFFxwIA8RuN61fBt9VUb2oxG0wOsoHD60IUKbD7IFZ9vkXGf43xl+zMQf/+Aww+pgDiS+iIouurSV1c6yb/H4Ra2at9vXPbsWFLI7ntrZxm9kZecRTO0syWw6hzcx5Al5i6eefD1dH45cnWIavvQZBEx+/va6IBFewK6G3NslIJo0Nfb0o06P52PNlVbkvokIx3fsF6o7IEQYHt6A="), new { u = unidadId }) > 0;

    /// <summary>
    /// A null monto, concepto, descripcion or clave is sent as SQL NULL, and how NULL is handled is
    /// up to the command text. The affected-row count from ExecuteAsync is discarded, so callers
    /// cannot tell whether any row changed.
    /// </summary>
    public static Task AjustarGastoDeAppAsync(System.Data.IDbConnection db, int gastoId, decimal? monto,
        string? concepto, string? descripcion, string? clave) =>
        db.ExecuteAsync(T("tpJ2tBZ5wXKDFazuspqFrRt80HY4oOTP9C9iUt30DSp/NM5uFu5KSjHl0qg8ZG5JjyEdIKZyfV76ItlErwdWSPBBOy3KYxirUIbj+aXzqM90bpjmLoXUmeD40i3S5BYtJ2iWEY1wcpqyTCxKwQsl29TQ9FuNRJnSSFRNIKl68Lw2HFSoXihM66oddotKDezl8nuSmBmg49e39ZlQpnLBmenCuh5548RUeAV+46+sC3O2lpPmQagEq+aDRTPxV8bG3JisQJ3hUmyAOXnFJwOrrV2afLnZTxIKWkI+mpjOoHMy/SmpTzoSNW2Hbie9zV9E8/GEtJ1wAE0TWj7qhy41bdQ5I8sOafqSkV7NdYXIHGrkuJ/Ufk3OM4gPvC4j53BdDSpFxBy0d/bAJCyI8Z6ftDhLHOAl7ArcFg9EmFPdzMcxnjsIjgeu/snER5r20y92vPs2Vmi1euB4j6wBokPBpXkbixzh+IUgNrt5mgELOWTrm+WLyHRnC5xu6OJDuAF2i9NGCWWWFbYyO8OLIyW1IRrTtJzmq37S/4usJN8PZTJFLZKj2CLTWuuEfUojWh1NX5rk5/rC88ei84h+2aoK3gXcDN/hyI52fBssZprXzC7UxgHlTfADxfzcLh3W5zTENtnlIpvD/vmnarbgWsAn/MZiN0EjGYydnXvz3S8IcG5Svg/CBfESaWLlycdSvaW+wMkNljUWRnF6JQ2TpLVue4lOC1IhG4oTBDGoOByuPThX5Kj69CEemgDRx+FMorMhaaGO/fjhcs+KNYup7hZHuN6Nlnw25jxSCDerbI6mD5wRX73Zt9zMXc20+IQAlkw+kJa5oU3crKFegRylw02RKqfhmCH7hN2sw7+00p+4just1ZY+YMZJXy4BYbdIMdYccRw/mL8PmDNXFpNwkB8mI4ZXlXYbZHziM/aiTsKsF58LNUGI4sAM3feengNW"), new { id = gastoId, m = monto, c = concepto, d = descripcion, k = clave });

    /// <summary>
    /// Returns 0m both when the expense has no row and when its amount is NULL, so callers cannot
    /// tell those cases from a real zero.
    /// </summary>
    public static Task<decimal> ImporteAsync(System.Data.IDbConnection db, int gastoId) =>
        db.ExecuteScalarAsync<decimal>(T("K8txCs0Vryvx/c9F1y2hT26mC865nopcUbVyrAXPB4NmkCXdturr3sxxSMKY9VsP0ovkmYMhQewfA9vJvEcae+pTEveSlyAxRKYCXcrrsZm29dqNGLxOGvL8tgq81XUVkoH0CdVMQ+aE7mXi50pJuZbJLmD+GO4OZU/kM38Hz7fo6O/TTd34w3X/KKDKNXB8JW7SH18UEFigF0bbL9vEhg=="), new { id = gastoId });

    public static async Task<List<MovilChGasto>> GastosDelViajeAsync(System.Data.IDbConnection db, int operadorId, int viajeId) =>
        (await db.QueryAsync<MovilChGasto>(SqlGastoApp + T("/KPsFS0lMucVnX2WvDGlILNVpSOd+N+JdIfZ8EC3GXTVhgn58u6NNbEz0BDFFB3tm6qRBUiPjPyEKulUq3rxTrRAHG05qeYHf6fEqomX3kZWsys12UOwYB9NCpwKnHFHkzWRuukTtawrbfkluJhvhUKrCPjNj304F2yrWRLxWFC6vMnBFlmXcWFb2ofokE2E"), new { op = operadorId, v = viajeId })).ToList();

    public static async Task<List<MovilChGasto>> GastosRecientesAsync(System.Data.IDbConnection db, int operadorId, int dias) =>
        (await db.QueryAsync<MovilChGasto>(SqlGastoApp + T("/p4moEmHHinJuEga/WWBH8Ig4GPTUjoVsHd0q088OJjzGBWq8RH2K9CSzZpEStq9PT/jfh4F5nYZecu/u9Wduj4zSQwo28Rd0bUrARQ2+CLX0VWLmW0tJQOYzDchpgtNgdZe/vkrlzUhffKCpAbZWNGEYSCmkutJsLYlZ37NwkKHJFfGkGy9T76Z2DF5FpBC0y"), new { op = operadorId, d = dias })).ToList();

    public static Task<string?> PdfDocumentoAsync(System.Data.IDbConnection db, long documentId) =>
        db.ExecuteScalarAsync<string>(T("O+9+zni8xHQHXZVR/ADKAUVk21WmIpGwJFvCFZetXUuFh1mO53xBGnongVU3/QYu2e7zzsimp3gK/sm37Po9IB8iFF9xko/qUy7J98MoqlyQoD+qHTg0iK432FrnW1IVfwyUNHreF3EPjsf16o2dlDfU/rY8C449QBfqKlelI7uPJteHeLgQSFvRatxiRvtO5NaoUZl6x2bUFbngQR9Yh3cB9/lFDc5dyX2hQh9CsIE3PPb8JbQklIE4NuK/Q3iZ4o4xPQmclzEtX2pjhCGBXHeAWCHroFObLLuzXcyd4bB7mQcgQFQpglfA"), new { d = documentId });
    /// <summary>
    /// Every command literal in the class except SqlGastoApp passes through this helper before it
    /// reaches Dapper.
    /// </summary>
    static string T(string c) => nsx.dht(c);
}
