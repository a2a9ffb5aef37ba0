/*
 * A List<Users> that adds nothing; entries keep insertion order, and nulls and duplicates are
 * allowed.
 */
using System.Collections.Generic;

public class UsersCollection:List<Users>
{
}
