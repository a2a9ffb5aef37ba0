/*
 * A List<UsersMerge> with no added members; null and duplicate entries are allowed.
 */
using System.Collections.Generic;

public class UsersMergeCollection:List<UsersMerge>
{
}
