/*
 * Typed list of tree standards built on BOList, adding no members of its own.
 */
using System.Web;

public class ESStdTrees : BOList<ESStdTree>
{
}
