/*
 * Kinds of sync action for personnel records, where Crear is the default value.
 */
namespace SynoBex.Modulos.Personal.Modelos;

public enum TipoAccionSinc { Crear, Ligar, Baja, Reingreso, Cambio, Decision }
