namespace EnlaceComercialPro.Modulos.Soporte;

// Written from HelpDeskController: the entity type sent with ticket automation events.
public static class EntityType
{
    public const string Ticket = "Ticket";
}
