/*
 * Whether an uploaded file's first bytes are those of an image format the logo accepts (PNG, JPEG,
 * GIF). Written from its caller, the logo upload.
 */
namespace EnlaceComercialPro.Modulos.Plataforma.Servicios;

public static class SeguridadBasica
{
    public static bool FirmaSoportada(byte[] cab)
    {
        if (cab == null || cab.Length < 4) return false;
        bool png = cab[0] == 0x89 && cab[1] == 0x50 && cab[2] == 0x4E && cab[3] == 0x47;
        bool jpg = cab[0] == 0xFF && cab[1] == 0xD8 && cab[2] == 0xFF;
        bool gif = cab[0] == 0x47 && cab[1] == 0x49 && cab[2] == 0x46 && cab[3] == 0x38;
        return png || jpg || gif;
    }
}
