/*
 * Runs a candidate password through fixed checks, reporting the first failed rule as a Spanish
 * message through the out parameter, and hashes accepted passwords with BCrypt. HashPassword does
 * no checking itself, so ValidatePassword must run first.
 */
using System;
using System.Linq;
using System.Security.Cryptography;

internal static class PasswordHashingService
{
    private static readonly string[] CommonPasswords = new string[]
    {
        "Password123!", "Qwerty123!", "P@ssw0rd!", "Abc123!@#",
        "Enlace123!", "TIJ2025!", "Admin123!@#",
        "P@55w0rd!"
    };
    public const int WorkFactor = 12;

    public static bool ValidatePassword(string password, out string error)
    {
        // On success error stays empty; each check returns at once, so "abc" reports only the
        // length rule.
        error = "";

        if (string.IsNullOrEmpty(password) || password.Length < 8)
        {
            error = "La contrase\u00f1a debe tener al menos 8 caracteres.";
            return false;
        }
        if (!password.Any(char.IsUpper))
        {
            error = "La contrase\u00f1a debe contener al menos una letra may\u00fascula.";
            return false;
        }
        if (!password.Any(char.IsLetter))
        {
            error = "La contrase\u00f1a debe contener al menos una letra.";
            return false;
        }
        if (!password.Any(char.IsDigit))
        {
            error = "La contrase\u00f1a debe contener al menos un n\u00famero.";
            return false;
        }
        // Punctuation or symbol both qualify, so '!' and '+' each pass.
        if (!password.Any(c => char.IsPunctuation(c) || char.IsSymbol(c)))
        {
            error = "La contrase\u00f1a debe contener al menos un car\u00e1cter especial.";
            return false;
        }
        // Exact, case-sensitive match: "password123!" is not listed and passes.
        if (Array.IndexOf(CommonPasswords, password) >= 0)
        {
            error = "La contrase\u00f1a es demasiado com\u00fan. Elige una m\u00e1s segura.";
            return false;
        }

        return true;
    }

    /// <summary>
    /// BCrypt generates a random salt and embeds it, with cost 12 (2^12 rounds), in the returned
    /// string.
    /// </summary>
    public static string HashPassword(string password)
        => BCrypt.Net.BCrypt.HashPassword(password, 12);
}
