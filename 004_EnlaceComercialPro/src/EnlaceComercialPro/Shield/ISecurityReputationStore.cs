/*
 * Reputation store for abusive clients: registering points with a signal, window, threshold and
 * cooldown returns an int and a flag. It also gives the top keys, ban checks, timed bans and bans
 * on log throttling.
 */
using System;
using System.Collections.Generic;

namespace EnlaceComercialPro.Shield
{
    public interface ISecurityReputationStore
    {
        (int, bool) Registrar(string key, int puntos, string senal, int ventanaSeg, int umbral, int cooldownSeg);
        IReadOnlyList<(string Ip, int Violaciones, string UltimaRegla, DateTime UltimaVez)> Top(int n);
        bool EstaBaneado(string key);
        void Banear(string key, int segundos);
        bool DebeLoguearBloqueo(string key, int minSeg);
    }
}
