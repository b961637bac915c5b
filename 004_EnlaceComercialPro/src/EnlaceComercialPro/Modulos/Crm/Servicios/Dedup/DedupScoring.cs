namespace EnlaceComercialPro.Modulos.Crm.Servicios.Dedup;

/// <summary>The score from which a candidate counts as the same lead (written from ApiV1Controller): the one the dedup service merges and resolves intake at.</summary>
public static class DedupScoring
{
    public const int UmbralDuplicado = ProspectoDedupService.ThresholdFuzzy;
}
