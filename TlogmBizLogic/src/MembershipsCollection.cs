/*
 * A List<Memberships> with no added members; it accepts null and duplicate entries.
 */
using System.Collections.Generic;

public class MembershipsCollection:List<Memberships>
{
}
