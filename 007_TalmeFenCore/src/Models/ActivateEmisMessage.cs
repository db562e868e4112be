/*
 * Holds the data for an activate-Emis message; all four properties are required, so initializers
 * must set each.
 */
using calvovio.library.ClinicalAPI;

namespace TalmeFen.Core.Models;

public class ActivateEmisMessage
{
    public ActivateEmisMessage()
    {
    }

    public required identifiers ClinicalId { get; set; }
    public required string Host { get; set; }
    public required string Db { get; set; }
    public required string SupplierId { get; set; }
}
