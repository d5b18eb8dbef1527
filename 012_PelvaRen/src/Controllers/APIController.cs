using System.Collections.Generic;
using System.Data.Entity;
using System.Linq;
using System.Threading.Tasks;
using PelvaRen.Models;

namespace PelvaRen.Controllers
{
    public static class APIController
    {
        // The parts under a part, at any depth (Nodes.Parent_ID names the part a node's part hangs from).
        public static async Task<List<int>> RecurseSF(int part_id)
        {
            using (var db = new TALVITRADataContext())
            {
                var result = new List<int>();
                var next = new List<int> { part_id };
                while (next.Count > 0)
                {
                    next = await db.Nodes.Where(n => n.Parent_ID.HasValue && next.Contains(n.Parent_ID.Value) && n.Part_ID != part_id)
                        .Select(n => n.Part_ID).Distinct().ToListAsync();
                    next = next.Except(result).ToList();
                    result.AddRange(next);
                }
                return result;
            }
        }
    }
}
