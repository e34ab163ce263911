/*
 * Builds a nested tree-view node list from the flat menu records of one mpId, and also hands back
 * the same records keyed by id text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using BriroDor.ValueObject;

namespace ObmeNix.Models
{
    public class TvNodeMenuManager
    {
        public IList<TvNodeMenu> GetTreeVeiwList(string db, int mpId, out Dictionary<string, EsWxMenu> menus)
        {
            EsWxMenuManager menuMgr = new EsWxMenuManager(db);
            var esWxMenus = menuMgr.GetAll(mpId);
            // With no menus, both the tree and the dictionary come back null.
            if (esWxMenus.Count() == 0)
            {
                menus = null;
                return null;
            }
            // Menus with SuperId 0 are the roots, and each node's tags holds its menu id as text
            // so children can be matched against it.
            List<TvNodeMenu> rootNodes = esWxMenus.Where(e1 => e1.SuperId == 0).Select(e1=>new TvNodeMenu
            {
                text = e1.Name,
                tags = e1.Id.ToString()
            }).ToList();
           
            foreach (var rootNode in rootNodes)
            {
                // Only roots get an extra edit node, because the recursive calls use the default
                // false. For menus 1 (root), 2 (under 1) and 3 (under 2), root 1 gets [2 with [3],
                // edit].
                BuildChildNode(rootNode, esWxMenus, true);
            }

            menus = new Dictionary<string, EsWxMenu>();
            foreach(EsWxMenu m in esWxMenus)
            {
                // Add throws on a repeated id.
                menus.Add(m.Id+"", m);
            }
            return rootNodes;
        }

        private void BuildChildNode(TvNodeMenu rootNode, IEnumerable<EsWxMenu> esWxMenus, bool canInsertSubMenu = false)
        {
            if (rootNode == null)
                return;
            // Children are matched by comparing SuperId as text with the parent's tags, so they
            // keep the order of the source list.
            var subEsWxMenus = esWxMenus.Where(e1 =>  e1.SuperId.ToString() == rootNode.tags).Select(p=>new TvNodeMenu { text = p.Name, tags = p.Id.ToString() }).ToList();
            if (subEsWxMenus.Count > 0)
            {
                foreach (var tvNode in subEsWxMenus)
                {
                    BuildChildNode(tvNode, esWxMenus);
                    rootNode.nodes.Add(tvNode);
                }
            }
            if(canInsertSubMenu)
            {
                rootNode.nodes.Add(new TvNodeMenu { text = "编辑", tags ="edit" });
            }
        }
    }
}
