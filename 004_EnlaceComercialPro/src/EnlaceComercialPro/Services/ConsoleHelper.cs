/*
 * Hides and shows the process's Windows console through user32 and kernel32 calls, keeping the
 * last visibility it set in a static flag that ToggleConsole reads. HideConsoleAsync hides the
 * window some time after start-up. StartHotkeyListener runs a background message loop that toggles
 * the window whenever Ctrl+Alt+C is pressed. Every method does nothing when the process has no
 * console window.
 */
using System.Runtime.InteropServices;

namespace EnlaceComercialPro.Services;

/// <summary>
/// Helper para manejar la visibilidad de la consola de Windows
/// </summary>
public static class ConsoleHelper
{
    #region Constantes para ShowWindow

    private const int SW_HIDE = 0; // Ocultar ventana
    private const int SW_SHOW = 5; // Mostrar ventana
    private const uint MOD_ALT = 1; // Alt
    private const uint MOD_CONTROL = 2; // Control
    private const uint VK_C = 0x43; // C key
    /// <summary>
    /// Id passed to RegisterHotKey; the message loop compares it with the wParam of WM_HOTKEY to
    /// recognize this hotkey.
    /// </summary>
    private const int HOTKEY_ID = 9000;

    #endregion

    #region P/Invoke

    [DllImport("kernel32.dll")]
    private static extern IntPtr GetConsoleWindow();

    [DllImport("user32.dll")]
    private static extern bool ShowWindow(IntPtr hWnd, int nCmdShow);

    [DllImport("user32.dll")]
    private static extern bool RegisterHotKey(IntPtr hWnd, int id, uint fsModifiers, uint vk);

    [DllImport("user32.dll")]
    private static extern bool UnregisterHotKey(IntPtr hWnd, int id);

    [DllImport("user32.dll")]
    private static extern bool SetForegroundWindow(IntPtr hWnd);

    [DllImport("user32.dll")]
    private static extern bool GetMessage(ref MSG lpMsg, IntPtr hWnd, uint wMsgFilterMin, uint wMsgFilterMax);

    /// <summary>
    /// Sequential layout so the fields line up with the native MSG structure that GetMessage fills
    /// in.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct MSG
    {
        public IntPtr hwnd;
        public uint message;
        public IntPtr wParam;
        public IntPtr lParam;
        public uint time;
        public POINT pt;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct POINT
    {
        public int x;
        public int y;
    }

    #endregion

    /// <summary>
    /// Starts true; set only by HideConsole, HideConsoleAsync and ShowConsole, and read by
    /// ToggleConsole to choose the next action.
    /// </summary>
    private static bool _isVisible = true;

    /// <summary>
    /// Oculta la consola de Windows automáticamente en hilo en segundo plano
    /// </summary>
    public static async Task HideConsoleAsync()
    {
        await Task.Delay(EnlaceConstants.GeneralDelayMs5000); // Esperar a que la app inicie

        // Hides the window again on each of several attempts spaced by a delay, so a console
        // window that appears late or is shown again during that period ends up hidden.
        for (int attempt = 0; attempt < EnlaceConstants.AttemptCount5; attempt++)
        {
            var consoleWindow = GetConsoleWindow();
            if (consoleWindow != IntPtr.Zero)
            {
                ShowWindow(consoleWindow, SW_HIDE);
                _isVisible = false;
            }
            await Task.Delay(EnlaceConstants.GeneralDelayMs1000);
        }
    }

    /// <summary>
    /// Oculta la consola de forma síncrona
    /// </summary>
    public static void HideConsole()
    {
        var consoleWindow = GetConsoleWindow();
        if (consoleWindow != IntPtr.Zero)
        {
            ShowWindow(consoleWindow, SW_HIDE);
            _isVisible = false;
        }
    }

    /// <summary>
    /// Muestra la consola de Windows
    /// </summary>
    public static void ShowConsole()
    {
        var consoleWindow = GetConsoleWindow();
        if (consoleWindow != IntPtr.Zero)
        {
            ShowWindow(consoleWindow, SW_SHOW);
            // Also brings the window to the front so it can be used right after it reappears.
            SetForegroundWindow(consoleWindow);
            _isVisible = true;
        }
    }

    /// <summary>
    /// Alterna la visibilidad de la consola
    /// </summary>
    public static void ToggleConsole()
    {
        if (_isVisible)
            HideConsole();
        else
            ShowConsole();
    }

    /// <summary>
    /// Inicia un listener de teclas de acceso rápido (Ctrl+Alt+C) que alterna la consola
    /// </summary>
    public static void StartHotkeyListener()
    {
        // RegisterHotKey with a null window handle posts WM_HOTKEY to the registering thread's
        // queue, so registration and the GetMessage loop must run in the same lambda on the same
        // thread.
        Task.Run(() =>
        {
            // Registrar hotkey: Ctrl + Alt + C
            if (RegisterHotKey(IntPtr.Zero, HOTKEY_ID, MOD_ALT | MOD_CONTROL, VK_C))
            {
                Console.WriteLine(EnlaceConstants.HotkeyRegisteredLogTag);

                var msg = new MSG();
                // GetMessage blocks until a message arrives and returns false on WM_QUIT, so this
                // loop holds the worker thread until a quit message is received.
                while (GetMessage(ref msg, IntPtr.Zero, 0, 0))
                {
                    // WM_HOTKEY = 0x0312
                    if (msg.message == 0x0312 && msg.wParam == HOTKEY_ID)
                    {
                        ToggleConsole();
                    }
                }
            }
            else
            {
                Console.WriteLine(EnlaceConstants.HotkeyRegisteredLogTag);
            }
        });
    }
}
