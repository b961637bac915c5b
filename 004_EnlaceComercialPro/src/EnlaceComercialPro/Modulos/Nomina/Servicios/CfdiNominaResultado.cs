/*
 * Carries the outcome of building one employee's payroll CFDI for one period: generated XML, error
 * and warning messages, monetary totals and identifiers, all held as plain settable values.
 * Callers fill it in and then read Valido, the only member with logic of its own.
 */
using System.Collections.Generic;

namespace EnlaceComercialPro.Modulos.Nomina.Servicios;

/// <summary>
/// Resultado de una operación de CFDI de nómina
/// </summary>
public class CfdiNominaResultado
{
    private string xml;

    /// <summary>
    /// Starts as an empty list rather than null, so Valido can read Count on a fresh instance;
    /// adding any message makes the result invalid.
    /// </summary>
    private List<string> errores = new List<string>();

    /// <summary>
    /// Also starts empty; warnings never influence Valido.
    /// </summary>
    private List<string> advertencias = new List<string>();

    private decimal totalPercepciones;

    private decimal totalDeducciones;

    private decimal totalOtrosPagos;

    /// <summary>
    /// Stored exactly as assigned; nothing here derives subtotal or total from the earnings,
    /// deductions or other-payment figures, so callers must keep them consistent.
    /// </summary>
    private decimal subTotal;

    private decimal total;

    private int idPeriodo;

    private int idEmpleado;

    private string rfcEmisor;

    public string Xml
    {
        get
        {
            return xml;
        }
        set
        {
            xml = value;
        }
    }

    public List<string> Errores
    {
        get
        {
            return errores;
        }
        set
        {
            errores = value;
        }
    }

    public List<string> Advertencias
    {
        get
        {
            return advertencias;
        }
        set
        {
            advertencias = value;
        }
    }

    /// <summary>
    /// Indica si no hubo errores y se obtuvo el XML del CFDI
    /// </summary>
    public bool Valido
    {
        get
        {
            // Errors are checked first, so any error returns false without evaluating the XML at
            // all.
            if (Errores.Count != 0)
            {
                return false;
            }

            // With zero errors, validity rests solely on the negated result of Despacho.ReglaTexto applied to
            // Xml with 0.
            return !Despacho.ReglaTexto(Xml, 0);
        }
    }

    public decimal TotalPercepciones
    {
        get
        {
            return totalPercepciones;
        }
        set
        {
            totalPercepciones = value;
        }
    }

    public decimal TotalDeducciones
    {
        get
        {
            return totalDeducciones;
        }
        set
        {
            totalDeducciones = value;
        }
    }

    public decimal TotalOtrosPagos
    {
        get
        {
            return totalOtrosPagos;
        }
        set
        {
            totalOtrosPagos = value;
        }
    }

    public decimal SubTotal
    {
        get
        {
            return subTotal;
        }
        set
        {
            subTotal = value;
        }
    }

    public decimal Total
    {
        get
        {
            return total;
        }
        set
        {
            total = value;
        }
    }

    public int IdPeriodo
    {
        get
        {
            return idPeriodo;
        }
        set
        {
            idPeriodo = value;
        }
    }

    public int IdEmpleado
    {
        get
        {
            return idEmpleado;
        }
        set
        {
            idEmpleado = value;
        }
    }

    public string RfcEmisor
    {
        get
        {
            return rfcEmisor;
        }
        set
        {
            rfcEmisor = value;
        }
    }
}
