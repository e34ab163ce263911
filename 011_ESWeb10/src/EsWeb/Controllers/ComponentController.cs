/*
 * Serves the JSON endpoints that back the standard-component designer, restricted by the Auth
 * attribute to the Admin, DeptAdmin and Designer roles. One group turns the dotted class paths
 * stored by ESStdClassRepo into nested MenuItem trees and edits those classes (save, move and
 * reorder, delete). Another group lists components of each standard type through a type-specific
 * repository and projects each row to an anonymous object for Api. The rest reads and writes
 * auto-id definitions, including their reusable free codes and per-key maximum numbers. Every
 * action creates its own repository and calls Connect(st) on it before any query, and passes
 * failures to EchoError.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web;
using System.Web.Mvc;
using System.Web.UI;
using System.Xml;
using System.Runtime.Remoting.Messaging;
using EsWeb.Models;
using EsWeb.Utility;


namespace EsWeb.Controllers
{
	[Auth("Admin,DeptAdmin,Designer")]
	public partial class ComponentController : ModuleController
	{
		/// <summary>
		/// Builds a tree from the class rows of one type: each row's Path is split on dots and
		/// walked from a blank root, with missing nodes created along the way. The row's Name and
		/// full Path are then written onto the last node. For rows "1" and "1.4", the root gets a
		/// child "1" whose child is "4", and that node's Data is "1.4". A segment that no row names
		/// exactly stays a node with no Name. Ids are matched only among siblings, so the same key
		/// may appear under different parents.
		/// </summary>
		MenuItem GetClassTree(CESEnum_StdType type)
		{
			var item = new MenuItem();
			var repo = new ESStdClassRepo();
			repo.Connect(st);
			var data = repo.GetAll(type);
			if (data == null)
			{
				EchoError(repo);
			}
			foreach (var std in data)
			{
				var parent = item;
				// RemoveEmptyEntries makes "1..4" and "1.4" walk the same nodes, and an empty path
				// writes the row onto the blank root itself.
				foreach (var key in std.Path.Split(new[] { "." }, StringSplitOptions.RemoveEmptyEntries))
				{
					var current = parent.Children.Where(p => p.Id == key).FirstOrDefault();
					if (current == null)
					{
						current = new MenuItem
						{
							Id = key,
							Type = std.StdType.ToString().ToLower()
						};
						parent.Children.Add(current);
					}
					parent = current;
				}
				parent.Name = std.Name;
				parent.Data = std.Path;
			}
			return item;
		}

		public ApiResult GetStdClassTree(int stdType = 0)
		{
			// Only the children are returned because the blank root is a container with no Id.
			var tree = GetClassTree((CESEnum_StdType)stdType).Children;
			return Api(new
			{
				tree,
			});
		}

		/// <summary>
		/// Builds the menu of standard types, with a class tree under each type's root node. The
		/// set of roots depends on the login's feature level.
		/// </summary>
		public ApiResult GetStdMenu()
		{
			var types = new List<string>()
{
	"StdSysVar",
	"StdAutoId",
	"StdDropDown",
	"StdList",
	"StdTree",
	"StdDynamic",
};
			// Traced by level: 0 or below gives the six base types; 1 adds InfoCollection; 2 to 4
			// add 2dBarcode and InfoCollection; 5 and 6 add Signature as well; 7 and above add
			// Signature, OCR and FormControl.
			if ( st.loginInfo.feature >= 2)
			{

				types.Add("Std2dBarcode");
				types.Add("StdInfoCollection");
				if (st.loginInfo.feature >= 5)
				{
					types.Add("StdSignature");
				}
				if (st.loginInfo.feature >= 7)
				{
					types.Add("StdOCR");
					types.Add("StdFormControl");
				}
			}
			else if (st.loginInfo.feature > 0)
			{
				types.Add("StdInfoCollection");
			}
			var item = new MenuItem();
			foreach (var type in types)
			{
				// Data holds the parsed enum value, matched case-insensitively (so "StdSysVar"
				// parses to stdSysvar), so that the rows below can find their root by StdType.
				item.Children.Add(new MenuItem
				{
					Id = type,
					Type = "ROOT",
					Data = Enum.Parse(typeof(CESEnum_StdType), type, true)
				});
			}
			var repo = new ESStdClassRepo();
			repo.Connect(st);
			// An empty type filter fetches the class rows of all types in one query, and the loop
			// sorts them into roots.
			var data = repo.GetAll("");
			if (data == null)
			{
				EchoError(repo);
			}
			foreach (var it in data)
			{
				// Rows are attached under the root of their StdType; rows of a type with no root
				// take the continue branch.
				var subItem = item.Children.Where(p => Equals(p.Data, it.StdType)).FirstOrDefault();
				if (subItem == null)
				{
					continue;
				}
				// A row with an empty path writes its Name and Path onto the root node itself,
				// replacing the enum in its Data.
				var parent = subItem;
				foreach (var key in it.Path.Split(new[] { "." }, StringSplitOptions.RemoveEmptyEntries))
				{
					var current = parent.Children.Where(p => p.Id == key).FirstOrDefault();
					if (current == null)
					{
						current = new MenuItem
						{
							Id = key,
							Type = it.StdType.ToString().ToLower()
						};
						parent.Children.Add(current);
					}
					parent = current;
				}
				parent.Name = it.Name;
				parent.Data = it.Path;
			}
			return Api(item.Children);
		}

		/// <summary>
		/// Creates a class when id is 0, otherwise renames or re-parents the existing one.
		/// </summary>
		public ApiResult SaveStdClass(string name, int parent, int type, int id = 0)
		{
			name = ApiValid.ValidClassName(name);
			var repo = new ESStdClassRepo();
			repo.Connect(st);
			var item = id != 0 ? repo.GetOne(id) : new ESStdClassItem()
			{
				StdType = (CESEnum_StdType)type
			};
			if (item == null)
			{
				EchoError(repo);
			}
			// When neither name nor parent changes, it returns before the uniqueness check, which
			// would otherwise find the item's own name.
			if (item.Name == name && item.SuperId == parent)
			{
				return Api();
			}
			// Uniqueness is checked among siblings under the target parent within the given type.
			if (!repo.CheckUnique(parent, type, name))
			{
				EchoError(repo);
			}
			item.Name = name;
			item.SuperId = parent;
			if (!repo.Save(ref item))
			{
				EchoError(repo);
			}
			return Api();
		}

		/// <summary>
		/// Moves a class to a new parent when it differs, then stores the sibling order sent in
		/// subs.
		/// </summary>
		public ApiResult SortStdClass(int id, int parent, string subs, int type)
		{
			var repo = new ESStdClassRepo();
			repo.Connect(st);
			var item = repo.GetOne(id);
			if (item == null)
			{
				EchoError(repo);
			}
			// The name is re-checked only on a real move, because the same name may already exist
			// under the new parent.
			if (item.SuperId != parent)
			{
				if (!repo.CheckUnique(parent, type, item.Name))
				{
					EchoError(repo);
				}
				item.SuperId = parent;
				if (!repo.Save(ref item))
				{
					EchoError(repo);
				}
			}
			// The order update runs on every call, so a reorder within the same parent needs no
			// save.
			if (!repo.UpdateSubOrder(id, subs, type))
			{
				EchoError(repo);
			}
			return Api();
		}

		public ApiResult DeleteStdClass(int id)
		{
			var repo = new ESStdClassRepo();
			repo.Connect(st);
			if (!repo.DeleteItem(id))
			{
				EchoError(repo);
			}
			return Api();
		}

		/// <summary>
		/// Sends each type to its list query; most take parent as the class filter, while
		/// FormControl, Dynamic and OCR list by type alone.
		/// </summary>
		public ApiResult GetStdAll(CESEnum_StdType type, int parent)
		{
			switch (type)
			{
				case CESEnum_StdType.stdFormControl:
				case CESEnum_StdType.stdDynamic:
				case CESEnum_StdType.stdOCR:
					return GetListStd(type);
				case CESEnum_StdType.stdAutoId:
					return GetListStdAutoId(parent);
				case CESEnum_StdType.stdDropdown:
					return GetListStdDropdown(parent);
				case CESEnum_StdType.stdTree:
					return GetListStdTree(parent);
				case CESEnum_StdType.stdList:
					return GetListStdList(parent);
				case CESEnum_StdType.stdSysvar:
				case CESEnum_StdType.stdInfoCollection:
					// SysVar and InfoCollection, and any value not listed, end up in the
					// InfoCollection listing after the switch.
					break;
				case CESEnum_StdType.std2dBarcode:
					return GetListStdBarCode(parent);
					return GetListStdFormControl(parent);
			}
			return GetListStd(CESEnum_StdType.stdInfoCollection);
		}

		/// <summary>
		/// Lists the components of one type for the current designer, with StdTypeIsExcludeFilter
		/// false so the type filter includes rather than excludes that type.
		/// </summary>
		ApiResult GetListStd(CESEnum_StdType type)
		{
			var repo = new ESFillStdRepo();
			var filter = new CESType_FilterDropdown()
			{
				stdType = type,
				DesignerId = UserId,
				StdTypeIsExcludeFilter = false
			};
			repo.Connect(st);
			var data = repo.GetAll(filter);
			if (data == null)
			{
				EchoError(repo);
			}
			var listStd = data.Select(p => new
			{
				p.Id,
				p.Name,
				p.StdType,
				p.IsBuildIn,
				p.ClassId,
				p.ClassFullPath,
				p.DesignerId,
				p.DesignerName,
				p.Remark,
				p.UpdTime,
				p.DesignerCode
			});
			return Api(listStd);
		}

		ApiResult GetListStdAutoId(int classId = 0)
		{
			var repo = new ESStdAutoIdRepo();
			repo.Connect(st);
			// A classId of 0 is passed through as given to the repository.
			var mycapt = repo.GetList(UserId, classId);
			var data = mycapt.Select(p => new
			{
				p.Id,
				p.Name,
				p.StdType,
				p.IsBuildIn,
				p.Sample,
				p.Reuse,
				p.Pattern,
				p.DesignerId,
				p.DesignerName,
				p.Remark,
				p.UpdTime
			});
			return Api(data);
		}

		ApiResult GetListStdDropdown(int classId = 0)
		{
			var repo = new ESStdDropdownRepo();
			repo.Connect(st);
			var filter = new CESType_FilterDropdown()
			{
				DesignerId = UserId,
				StdTypeIsExcludeFilter = false,
				ClassId = classId
			};
			var data = repo.GetAll(filter, false);
			var listStd = data.Select(p => new
			{
				p.Id,
				p.Name,
				p.StdType,
				p.IsBuildIn,
				p.ClassId,
				p.ClassFullPath,
				p.DesignerId,
				p.DesignerName,
				p.Remark,
				p.UpdTime
			});
			return Api(listStd);
		}

		ApiResult GetListStdTree(int classId = 0)
		{
			var repo = new ESStdTreeRepo();
			repo.Connect(st);
			var filter = new CESType_FilterDropdown()
			{
				DesignerId = UserId,
				StdTypeIsExcludeFilter = false,
				ClassId = classId
			};
			// The extra boolean flags are passed as given; their meaning belongs to the
			// repository.
			var data = repo.GetAll(filter, false, true);
			var listStd = data.Select(p => new
			{
				p.Id,
				p.Name,
				p.IsBuildIn,
				p.StdType,
				p.ClassId,
				p.ClassFullPath,
				p.DesignerId,
				p.DesignerName,
				p.Remark,
				p.UpdTime
			});
			return Api(listStd);
		}

		ApiResult GetListStdList(int classId = 0)
		{
			var repo = new ESStdListRepo();
			repo.Connect(st);
			var filter = new CESType_FilterDropdown()
			{
				DesignerId = UserId,
				StdTypeIsExcludeFilter = false,
				ClassId = classId
			};
			var data = repo.GetAll(filter, false, true);
			var listStd = data.Select(p => new
			{
				p.Id,
				p.Name,
				p.IsBuildIn,
				p.StdType,
				p.ClassId,
				p.ClassFullPath,
				p.DesignerId,
				p.DesignerName,
				p.Remark,
				p.UpdTime
			});
			return Api(listStd);
		}

		ApiResult GetListStdBarCode(int classId = 0)
		{
			var repo = new ESStd2dBarCodeRepo();
			repo.Connect(st);
			var filter = new CESType_FilterDropdown()
			{
				DesignerId = UserId,
				StdTypeIsExcludeFilter = false,
				ClassId = classId
			};
			var data = repo.GetAll(filter);
			var listStd = data.Select(p => new
			{
				p.Id,
				p.Name,
				p.CodeType,
				p.ClassId,
				p.ClassFullPath,
				p.AutoIdText,
				p.ApplyNum,
				p.IsBuildIn,
				p.StdType,
				p.DesignerId,
				p.DesignerName,
				p.Remark,
				p.UpdTime,
				p.OtherCanUpd
			});
			return Api(listStd);
		}

		ApiResult GetListStdFormControl(int classId = 0)
		{
			var repo = new ESStdFormControlRepo();
			repo.Connect(st);
			var filter = new CESType_FilterDropdown()
			{
				DesignerId = UserId,
				StdTypeIsExcludeFilter = false,
				ClassId = classId
			};
			var data = repo.GetAll(filter, false);
			var listStd = data.Select(p => new
			{
				p.Id,
				p.Name,
				p.StdType,
				p.ClassId,
				p.ClassFullPath,
				p.DesignerId,
				p.DesignerName,
				p.Remark,
				p.UpdTime
			});
			return Api(listStd);
		}

		/// <summary>
		/// Returns the form data for one auto-id along with the auto-id class tree. For an existing
		/// id it also returns its free codes and current maximum numbers.
		/// </summary>
		public ApiResult GetStdAutoId(int id = 0)
		{
			var tree = GetClassTree(CESEnum_StdType.stdAutoId).Children;
			var repo = new ESStdAutoIdRepo();
			repo.Connect(st);
			var item = id == 0 ? new ESStdAutoId() : repo.GetOne(id);
			if (item == null)
			{
				EchoError(repo);
			}
			var values = new
			{
				Id = item.Id,
				name = item.Name,
				parent = item.ClassId,
				pattern = item.Sample,
				idRule = item.Pattern,
				reuse = item.Reuse,
				otherCanUpd = item.Id != 0 ? item.OtherCanUpd : true,
				parts = item.Parts,
			};
			// A new definition has no stored codes or counters yet, so it returns before the
			// repository is asked for them.
			if (values.Id == 0)
			{
				return Api(new
				{
					values,
					tree,
				});
			}
			var freeId = repo.GetFreeIds(ref item);
			// The free codes come back as one comma-separated string, and each code becomes an
			// object with a codes field.
			var free = freeId.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries)
				.Select(p => new
				{
					codes = p,
				});
			var extraMax = new List<dynamic>();

			var maxNumbers = repo.GetMaxNumbers(ref item);
			if(string.IsNullOrEmpty(maxNumbers))
			{
				EchoError(repo);
			}
			// "fail" is checked after the empty check, and like an empty result it skips parsing.
			if (maxNumbers != "fail" && maxNumbers != "")
			{
				var xmlMaxNumbers = new XmlDocument();
				// With a null resolver, LoadXml does not fetch external entities or DTDs named in
				// the returned XML.
				xmlMaxNumbers.XmlResolver = null;
				xmlMaxNumbers.LoadXml(maxNumbers);
				// Each child of the root element must be an element, and its typeName and maxno
				// attributes become the label and value of one row.
				extraMax.AddRange(xmlMaxNumbers.DocumentElement.ChildNodes.Cast<XmlElement>()
					.Select(p => new
					{
						label = p.GetAttribute("typeName"),
						value = p.GetAttribute("maxno"),
					}));
			}
			return Api(new
			{
				values,
				tree,
				free,
				extraMax
			});

		}

		/// <summary>
		/// Builds a transient auto-id from the posted parts, and the repository formats a sample
		/// code from it without saving anything.
		/// </summary>
		public ApiResult GetStdAutoIdSample(int id, List<IdPartParam> parts)
		{
			var repo1 = new ESStdAutoIdRepo();
			repo1.Connect(st);
			var autoId = new ESStdAutoId();
			if (parts != null)
			{
				foreach (var part in parts)
				{
					autoId.AddPart(new CESType_IdPart()
					{
						PartType = part.PartType,
						FixText = part.FixText,
						NumLen = part.NumLen,
						SysVar = part.SysVar,
						YmdStyle = part.YmdStyle,
						PartId = part.PartId,
					});
				}
			}

			var s = repo1.GetSample(ref autoId);

			if (s == null)
			{
				EchoError(repo1);
			}
			return Api(new
			{
				sample = s
			});

		}

		/// <summary>
		/// Request validation is turned off so that the pattern and fixed-text parts can contain
		/// markup-like characters.
		/// </summary>
		[ValidateInput(false)]
		public ApiResult SaveStdAutoId(int id, string name, int parent, string pattern, int reuse, bool otherCanUpd, List<IdPartParam> parts)
		{
			var repo = new ESStdAutoIdRepo();
			repo.Connect(st);
			var item = id == 0 ? new ESStdAutoId() : repo.GetOne(id);
			if (item == null)
			{
				EchoError(repo);
			}
			// Line breaks are removed from the name before it is stored.
			item.Name = Util.ClearCrLf(name);
			item.ClassId = parent;
			item.Reuse = (CESEnum_IdReuse)reuse;
			item.OtherCanUpd = otherCanUpd;
			item.Pattern = pattern;
			// Existing parts are cleared first so the posted list replaces them; a null list saves
			// the definition with no parts.
			item.ClearParts();
			if (parts != null)
			{
				foreach (var part in parts)
				{
					item.AddPart(new CESType_IdPart()
					{
						PartType = part.PartType,
						FixText = part.FixText,
						NumLen = part.NumLen,
						SysVar = part.SysVar,
						YmdStyle = part.YmdStyle,
						PartId = part.PartId,
					});
				}
			}
			if (!item.CheckValid())
			{
				EchoError(item);
			}
			string repeatName = "";
			// CheckUnique fills repeatName with the conflicting name, and that name is passed to
			// EchoError with code -1.
			if (!repo.CheckUnique(item, ref repeatName))
			{
				EchoError(-1, repeatName);
			}
			// An Id of 0 means the item came from the constructor and is inserted; otherwise the
			// loaded row is updated.
			if (item.Id == 0)
			{
				if (!repo.Add(ref item))
				{
					EchoError(repo);
				}
			}
			else
			{
				if (!repo.Update(ref item))
				{
					EchoError(repo);
				}
			}
			return Api();
		}

		/// <summary>
		/// Deletes the selected free codes one at a time, each with its own repository call.
		/// </summary>
		public ApiResult DeleteStdAutoIdFree(int id, string[] codes)
		{
			var repo = new ESStdAutoIdRepo();
			repo.Connect(st);
			foreach (var code in codes)
			{
				if (!repo.DelFreeId(code, id))
				{
					EchoError(repo);
				}
			}
			return Api();
		}

		/// <summary>
		/// Each key of max is a counter key for this auto-id, and its value is passed as the new
		/// start number.
		/// </summary>
		public ApiResult SetStdAutoIdMax(int id, Dictionary<string, int> max)
		{
			var repo = new ESStdAutoIdRepo();
			repo.Connect(st);
			var autoId = repo.GetOne(id);
			if (autoId == null)
			{
				EchoError(repo);
			}
			foreach (var key in max.Keys)
			{
				if (!repo.ResetStartNo(autoId, key, max[key]))
				{
					EchoError(repo);
				}
			}
			return Api();
		}

		
		/// <summary>
		/// Exposes the shared _GetDtDef lookup, by id or name, as an API result.
		/// </summary>
		public ApiResult GetDtDef(int id = 0, string name = "", bool withRts = false)
		{
			return Api(_GetDtDef(id, name, withRts));
		}
	}
}
