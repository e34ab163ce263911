/*
 * Serves JSON endpoints for managing banners (called subjects here) and the site's stored web
 * settings. Banner actions load a cESBanner through cESBannerRepo and decide whether the caller
 * may design it, using the banner's DesignAcl and then the global DesignAllUserIds list. Depending
 * on that, they return either the access list alone or a full design view that includes a class
 * tree of selectable objects. Save actions rebuild the banner's Items, Acl and DesignAcl lists
 * from the posted parameters, then call Add or Update. Setting actions go through GetWebSetting
 * and SaveWebSetting, which read the ESHome record's WebSetting JSON, change it, write it back and
 * re-read the cached ESHome.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Web.Mvc;
using EsWeb.Models;
using EsWeb.Utility;
using Newtonsoft.Json;

namespace EsWeb.Controllers
{
	/// <summary>
	/// Actions without an Auth attribute of their own carry only this class-level one.
	/// </summary>
	[Auth("Admin,Designer")]
	public class FrameController : ModuleController
	{
		[Auth("AuthAdmin")]
		public ApiResult GetSubjects()
		{
			// Fetches only the banner objects that this user may design. The left join below keeps
			// every banner from GetAll(2, 0) and uses that set only to mark each banner.
			cBOs allBOsForDesigner = GetAllBOsForDesigner(-1, UserId, 0, new CESEnum_objType[]
			{
				CESEnum_objType.objBanner
			});
			cESBannerRepo cESBannerRepo = new cESBannerRepo();
			cESBannerRepo.Connect(st, "", "");
			cESBanners all = cESBannerRepo.GetAll(2, 0);
			// A banner with no match in the designer set gets isUser false and ord 0. Example: a
			// designable banner with OrdNo 5 sorts at 5, while an unmatched banner sorts at 0,
			// ahead of it.
			var source = from b in all
			join c in allBOsForDesigner on b.BannerId equals c.ObjId into bs
			from c in bs.DefaultIfEmpty()
			select new
			{
				id = b.BannerId, 
				name = b.BannerName, 
				isUser = c != null && !b.BuiltIn, 
				ord = (c != null) ? b.OrdNo : 0, 
				isDyn = b.IsDynamic
			};
			// OrderBy is a stable sort, so banners with the same ord keep the order in which the
			// repository returned them.
			return Api(source.OrderBy(t => t.ord));
		}

		private cBOs GetAllSubjectObj()
		{
			// Auth admins pass 0 as the user argument, and everyone else passes their own UserId.
			return GetAllBOsForDesigner(-1, !IsAuthAdmin ? UserId : 0, 0, new CESEnum_objType[]
			{
				CESEnum_objType.objRt, 
				CESEnum_objType.objBanner, 
				CESEnum_objType.objRt, 
				CESEnum_objType.objQry, 
				CESEnum_objType.objMap, 
				CESEnum_objType.objRt
			});
		}

		protected MenuItem MakeMenuItem(cBO item)
		{
			// Type holds the object's numeric enum value as text. This separates object leaves
			// from the folder ("F"), "none" and "map" nodes built in GetSubject.
			return new MenuItem
			{
				Name = item.Name, 
				Id = item.ObjId.ToString(), 
				Type = ((int)item.ObjType).ToString(), 
				Data = item.RtId
			};
		}

		[Auth("AuthAdmin")]
		public ApiResult GetSubject(int id)
		{
			cESBannerRepo esbannerRepo = new cESBannerRepo();
			esbannerRepo.Connect(this.st, "", "");
			cESBanner it = esbannerRepo.GetOne(id);
			if (it == null)
			{
				this.EchoError(esbannerRepo);
			}
			// A request for id 0 counts as a designer from the start. Otherwise designer status
			// comes from the banner's DesignAcl and then from the global list.
			bool isDesigner = id == 0;
			if (it.BaseObj.DesignAcl.Exists((cBODesignAci t) => t.DesignerId == this.st.loginInfo.userId))
			{
				isDesigner = true;
			}
			if (!isDesigner)
			{
				// The global list is comma separated. RemoveEmptyEntries drops empty pieces, so an
				// empty string yields no ids and grants nothing.
				string[] designAllUserIds = this.GetDgnGlobalSafe().DesignAllUserIds.Split(new char[]
				{
					','
				}, StringSplitOptions.RemoveEmptyEntries);
				isDesigner = designAllUserIds.Contains(this.UserId.ToString());
			}
			// An auth admin who is not a designer gets only the name, built-in flag and access
			// list, with no tree, items or designers.
			if (!isDesigner && this.st.loginInfo.isAuthAdmin)
			{
				return Api(new
				{
					id = it.BannerId, 
					name = it.BannerName, 
					builtIn = it.BuiltIn, 
					auths = from t in it.BaseObj.Acl
					select new
					{
						id = t.Id, 
						@by = t.AuthBy, 
						name = t.Name, 
						deptIds = t.DeptIds, 
						deptNames = t.DeptNames, 
						deptScope = t.DeptScope
					}
				});
			}
			MenuItem root = new MenuItem();
			cBOs subjectObjs = null;
			// For built-in banners this block is skipped. subjectObjs then stays null, std comes
			// back empty, and every item's type is null.
			if (!it.BuiltIn)
			{
				subjectObjs = this.GetAllSubjectObj();
				List<ESTmpClass> tmpClasses = this.GetTmpClasses();
				foreach (ESTmpClass item in tmpClasses)
				{
					MenuItem menuItem = root;
					// Each class path is walked one dot-separated segment at a time, and a folder
					// node with id "C"+segment is reused or created. Example: Path "A.B" ends at
					// node "CB" under "CA". The last node gets the class name, the path and the
					// objects in that class.
					string[] pathKeys = item.Path.Split(new char[]
					{
						'.'
					}, StringSplitOptions.RemoveEmptyEntries);
					for (int i = 0; i < pathKeys.Length; i++)
					{
						string key = pathKeys[i];
						MenuItem childItem = menuItem.Children.Where((MenuItem m) => m.Id == "C" + key).FirstOrDefault();
						if (childItem == null)
						{
							childItem = new MenuItem
							{
								Id = "C" + key, 
								Type = "F"
							};
							// The new folder goes after the leading folder children and before the
							// first non-folder child, which keeps folders ahead of leaves.
							// Example: for children [F, F, leaf], j is 2.
							int j;
							for (j = 0; j < menuItem.Children.Count; j++)
							{
								if (menuItem.Children[j].Type != "F")
								{
									break;
								}
							}
							menuItem.Children.Insert(j, childItem);
						}
						menuItem = childItem;
					}
					// Only the node that ends a class path gets a Name. A segment node with no
					// class of its own keeps the default Name. If two classes share a path, the
					// later one's name wins, and both add their objects.
					menuItem.Name = item.ClassName;
					menuItem.Data = item.Path;
					foreach (cBO bo in subjectObjs)
					{
						if (bo.ClassId == item.ClassId)
						{
							menuItem.Children.Add(this.MakeMenuItem(bo));
						}
					}
				}
				MenuItem noClassItem = new MenuItem
				{
					Type = "none", 
					Id = "none"
				};
				MenuItem mapItem = new MenuItem
				{
					Type = "map", 
					Id = "map"
				};
				// Objects with ClassId 0 are sorted into a "map" bucket or a "none" bucket. Both
				// buckets are inserted at index 0, so the final order is none, then map, then the
				// class folders.
				foreach (cBO bo in subjectObjs)
				{
					if (bo.ClassId == 0)
					{
						if (bo.ObjType == CESEnum_objType.objMap)
						{
							mapItem.Children.Add(this.MakeMenuItem(bo));
						}
						else
						{
							noClassItem.Children.Add(this.MakeMenuItem(bo));
						}
					}
				}
				if (mapItem.Children.Count > 0)
				{
					root.Children.Insert(0, mapItem);
				}
				if (noClassItem.Children.Count > 0)
				{
					root.Children.Insert(0, noClassItem);
				}
			}
			ESUsers allDesigners = this._GetAllDesigners();
			// The type is null when the item's object is not among subjectObjs, which includes
			// every item of a built-in banner.
			IEnumerable<object> Items = it.Items.Select((cESBannerItem t) => new
			{
				id = t.ObjId, 
				name = t.ObjName, 
				type = (subjectObjs == null || subjectObjs.Find((cBO m) => m.ObjId == t.ObjId) == null) ? (CESEnum_objType?)null : subjectObjs.Find((cBO m) => m.ObjId == t.ObjId).ObjType, 
				start = t.IsStart, 
				fltId = t.FilterFldId, 
				fltName = t.FilterFldName
			});
			return Api(new
			{
				id = it.BannerId, 
				name = it.BannerName, 
				builtIn = it.BuiltIn, 
				auths = from t in it.BaseObj.Acl
				select new
				{
					id = t.Id, 
					@by = t.AuthBy, 
					name = t.Name, 
					deptIds = t.DeptIds, 
					deptNames = t.DeptNames, 
					deptScope = t.DeptScope
				}, 
				designers = from t in allDesigners
				select new FrameController.DesignAuthParam
				{
					Id = t.Id, 
					Name = t.Name, 
					Dgn = (it.BaseObj.DesignAcl.Where((cBODesignAci m) => m.DesignerId == t.Id).Count<cBODesignAci>() > 0)
				}, 
				items = Items, 
				std = root.Children, 
				showLeftTree = it.ShowLeftTree, 
				autoExpand = it.AutoExpand, 
				hideFolder = it.HideFolder, 
				logoPath = (string.IsNullOrEmpty(it.BaseObj.LogoPath) ? "" : Util.DynamicImgPath(it.BaseObj.LogoPath)), 
				isDynamic = it.IsDynamic, 
				stdId = it.StdId, 
				layout = it.Layout
			});
		}

		public ApiResult SortSubject(string ids)
		{
			cESBannerRepo esbannerRepo = new cESBannerRepo();
			esbannerRepo.Connect(this.st, "", "");
			// The ids string is passed to SetOrder exactly as received.
			if (!esbannerRepo.SetOrder(ids))
			{
				this.EchoError(esbannerRepo);
			}
			return Api();
		}

		[Auth("AuthAdmin")]
		public ApiResult SaveSubjectAuth(int id, string name, List<FrameController.AuthItemParam> auths)
		{
			cESBannerRepo esbannerRepo = new cESBannerRepo();
			esbannerRepo.Connect(this.st, "", "");
			cESBanner it = esbannerRepo.GetOne(id);
			if (it == null)
			{
				this.EchoError(esbannerRepo);
			}
			it.BannerName = name;
			this.UpdSubjectAuth(it, auths);
			if (!esbannerRepo.Update(ref it))
			{
				this.EchoError(esbannerRepo);
			}
			return Api();
		}

		public ApiResult DeleteSubject(int id)
		{
			cESBannerRepo esbannerRepo = new cESBannerRepo();
			esbannerRepo.Connect(this.st, "", "");
			if (!esbannerRepo.Delete(id))
			{
				this.EchoError(esbannerRepo);
			}
			return Api();
		}

		private void UpdSubjectAuth(cESBanner it, List<FrameController.AuthItemParam> auths)
		{
			// The whole Acl is replaced. When auths is null, the list ends up empty.
			it.BaseObj.Acl.Clear();
			if (auths != null)
			{
				foreach (FrameController.AuthItemParam i in auths)
				{
					cBOAci item = new cBOAci
					{
						AuthBy = i.AuthBy
					};
					// Any AuthBy other than user is stored as a role. DeptScope becomes SpecDept
					// only when DeptIds is non-empty; otherwise it keeps the cBOAci default, and
					// the posted DeptScope is not read.
					if (i.AuthBy == (int)ESEnumAciAuthBy.user)
					{
						item.UserId = i.Id;
						item.UserName = i.Name;
					}
					else
					{
						item.RoleId = i.Id;
						item.RoleName = i.Name;
						item.DeptIds = i.DeptIds;
						item.DeptNames = i.DeptNames;
						if (!string.IsNullOrEmpty(i.DeptIds))
						{
							item.DeptScope = (int)ESEnumAciDeptScope.SpecDept;
						}
					}
					it.BaseObj.Acl.Add(item);
				}
			}
		}

		public ApiResult SaveSubject(int id, string name, List<FrameController.AuthItemParam> auths, List<FrameController.SubjectItemParam> items, List<FrameController.DesignAuthParam> designers, bool showLeftTree, string logoPath, bool autoExpand = false, bool hideFolder = false)
		{
			cESBannerRepo esbannerRepo = new cESBannerRepo();
			esbannerRepo.Connect(this.st, "", "");
			// Id 0 builds a new banner. After the edits, BannerId 0 sends it to Add instead of
			// Update.
			cESBanner it = (id == 0) ? new cESBanner() : esbannerRepo.GetOne(id);
			if (it == null)
			{
				this.EchoError(esbannerRepo);
			}
			// Built-in banners keep their name, items, designers and logo, and only their access
			// list is replaced below.
			if (!it.BuiltIn)
			{
				it.BannerName = name;
				it.ShowLeftTree = showLeftTree;
				it.AutoExpand = autoExpand;
				it.HideFolder = hideFolder;
				// Items are replaced wholesale from the posted list. FilterFldName is not set
				// here.
				it.Items.Clear();
				foreach (FrameController.SubjectItemParam i in items)
				{
					it.Items.Add(new cESBannerItem
					{
						ObjId = i.Id,
						ObjName = i.Name,
						IsStart = i.IsStart,
						FilterFldId = i.FilterFldId
					});
				}
				// A caller who is missing from the posted designers is appended with Dgn true. An
				// entry already present for the caller is kept exactly as posted.
				if (Enumerable.Count<FrameController.DesignAuthParam>(from t in designers
				where t.Id == this.UserId
				select t) == 0)
				{
					designers.Add(new FrameController.DesignAuthParam
					{
						Id = this.UserId, 
						Dgn = true
					});
				}
				it.BaseObj.DesignAcl.Clear();
				foreach (FrameController.DesignAuthParam designer in designers)
				{
					it.BaseObj.DesignAcl.Add(new cBODesignAci
					{
						DesignerId = designer.Id, 
						DesignerName = designer.Name, 
						Dgn = designer.Dgn
					});
				}
				// DeDynamicImgPath converts the posted logo path back, the reverse of the
				// DynamicImgPath call in GetSubject.
				it.BaseObj.LogoPath = (string.IsNullOrEmpty(logoPath) ? "" : Util.DeDynamicImgPath(logoPath));
			}
			this.UpdSubjectAuth(it, auths);
			if (it.BannerId == 0)
			{
				if (!esbannerRepo.Add(ref it))
				{
					this.EchoError(esbannerRepo);
				}
			}
			else
			{
				if (!esbannerRepo.Update(ref it))
				{
					this.EchoError(esbannerRepo);
				}
			}
			return Api();
		}

		public ApiResult GetFilterFlds(string id, bool isQry = false)
		{
			// Date fields are keyed by field id and named "table.field". Add throws if the same
			// field id turns up twice.
			Dictionary<int, string> dateFlds = new Dictionary<int, string>();
			if (isQry)
			{
				ESQryRepo esqryRepo = new ESQryRepo();
				esqryRepo.Connect(this.st, "", "");
				// In query mode the id must parse as an int. Main and sub-tab fields are both
				// prefixed with the query's Ds.DtName.
				cESQry one = esqryRepo.GetOne(int.Parse(id), true, 0, false);
				foreach (cESQryFld i in one.Flds)
				{
					if (i.BaseType == CESEnum_BaseType.esBaseTypeDate || i.BaseType == CESEnum_BaseType.esBaseTypeDate || i.BaseType == CESEnum_BaseType.esBaseTypeDate)
					{
						dateFlds.Add(i.FldId, string.Format("{0}.{1}", one.Ds.DtName, i.FldName));
					}
				}
				foreach (cESQrySubTab subTab in one.SubTabs)
				{
					foreach (cESQryFld subFld in subTab.Flds)
					{
						if (subFld.BaseType == CESEnum_BaseType.esBaseTypeDate || subFld.BaseType == CESEnum_BaseType.esBaseTypeDate || subFld.BaseType == CESEnum_BaseType.esBaseTypeDate)
						{
							dateFlds.Add(subFld.FldId, string.Format("{0}.{1}", one.Ds.DtName, subFld.FldName));
						}
					}
				}
			}
			else
			{
				ESRtTableRepo esrtTableRepo = new ESRtTableRepo();
				esrtTableRepo.Connect(this.st, "", "");
				// In the other mode every table of the given RtId is scanned, and virtual fields
				// are skipped.
				ESRtTables all = esrtTableRepo.GetAll(new CESType_FilterRtTable
				{
					RtId = id
				}, true, false, false, false);
				foreach (ESRtTable table in all)
				{
					foreach (ESRtField fld in table.Fields)
					{
						if (!fld.IsVirtual)
						{
							if (fld.BaseType == CESEnum_BaseType.esBaseTypeDate || fld.BaseType == CESEnum_BaseType.esBaseTypeDate || fld.BaseType == CESEnum_BaseType.esBaseTypeDate)
							{
								dateFlds.Add(fld.Id, string.Format("{0}.{1}", table.Name, fld.Name));
							}
						}
					}
				}
			}
			return Api(new
			{
				flds = dateFlds.Select((KeyValuePair<int, string> t) => new
				{
					id = t.Key, 
					name = t.Value
				}), 
				prefs = (from t in dateFlds.Values
				select t.Substring(0, t.IndexOf("."))).Distinct<string>()
			});
		}

		public ApiResult GetDynamicSubject(int id)
		{
			cESBannerRepo esbannerRepo = new cESBannerRepo();
			esbannerRepo.Connect(this.st, "", "");
			cESBanner it = esbannerRepo.GetOne(id);
			if (it == null)
			{
				this.EchoError(esbannerRepo);
			}
			// Unlike GetSubject, id 0 grants nothing here. Non-designers and built-in banners get
			// an empty result.
			bool isDesigner = false;
			if (it.BaseObj.DesignAcl.Exists((cBODesignAci t) => t.DesignerId == this.st.loginInfo.userId))
			{
				isDesigner = true;
			}
			if (!isDesigner)
			{
				string[] designAllUserIds = this.GetDgnGlobalSafe().DesignAllUserIds.Split(new char[]
				{
					','
				}, StringSplitOptions.RemoveEmptyEntries);
				isDesigner = designAllUserIds.Contains(this.UserId.ToString());
			}
			ApiResult result;
			if (!isDesigner || it.BuiltIn)
			{
				result = Api();
			}
			else
			{
				cBOs objs = this.GetAllBOsForDesigner(-1, 0, 0, new CESEnum_objType[]
				{
					CESEnum_objType.objRt, 
					CESEnum_objType.objBanner
				});
				// Items whose object is not in objs are dropped, so both Find calls below always
				// find a match.
				IEnumerable<object> Items = from t in it.Items
				where objs.ContainsId(t.ObjId)
				select new
				{
					id = t.ObjId, 
					name = t.ObjName, 
					type = objs.Find((cBO m) => m.ObjId == t.ObjId).ObjType, 
					rtValue = objs.Find((cBO m) => m.ObjId == t.ObjId).RtId, 
					fltId = t.FilterFldId, 
					fltName = t.FilterFldName
				};
				string text = "";
				if (it.StdId != 0)
				{
					ESFillStdRepo esfillStdRepo = new ESFillStdRepo();
					esfillStdRepo.Connect(this.st, "", "");
					ESFillStds all = esfillStdRepo.GetAll(new CESType_FilterDropdown
					{
						Id = it.StdId.ToString()
					});
					// stdName is filled only when exactly one fill standard matches StdId.
					if (all.Count == 1)
					{
						text = all[0].Name;
					}
				}
				result = Api(new
				{
					id = it.BannerId, 
					name = it.BannerName, 
					items = Items, 
					isDynamic = it.IsDynamic, 
					stdId = it.StdId, 
					stdName = text, 
					layout = it.Layout
				});
			}
			return result;
		}

		public ApiResult SaveDynamicSubject(int id, bool isDynamic, int stdId, CESEnum_DynamicLayout layout, List<FrameController.SubjectItemParam> items)
		{
			cESBannerRepo esbannerRepo = new cESBannerRepo();
			esbannerRepo.Connect(this.st, "", "");
			cESBanner it = esbannerRepo.GetOne(id);
			if (it == null)
			{
				this.EchoError(esbannerRepo);
			}
			ApiResult result;
			if (it.BuiltIn)
			{
				result = Api();
			}
			else
			{
				it.IsDynamic = isDynamic;
				it.StdId = stdId;
				it.Layout = layout;
				// Only the filter field of existing items changes, matched by ObjId. Posted items
				// that have no match are ignored, and existing items left out of the post keep
				// their filter.
				foreach (cESBannerItem obj in it.Items)
				{
					FrameController.SubjectItemParam subjectItemParam = items.Find((FrameController.SubjectItemParam t) => t.Id == obj.ObjId);
					if (subjectItemParam != null)
					{
						obj.FilterFldId = subjectItemParam.FilterFldId;
					}
				}
				if (!esbannerRepo.Update(ref it))
				{
					this.EchoError(esbannerRepo);
				}
				result = Api();
			}
			return result;
		}

		private WebSetting GetWebSetting()
		{
			ESHomeRepo eshomeRepo = new ESHomeRepo();
			eshomeRepo.Connect(this.st, "", "");
			ESHome one = eshomeRepo.GetOne(true, false);
			// An empty stored string yields a default WebSetting instead of a deserialization
			// call.
			return string.IsNullOrEmpty(one.WebSetting) ? new WebSetting() : JsonConvert.DeserializeObject<WebSetting>(one.WebSetting);
		}

		/// <summary>
		/// Does a read-modify-write: upd changes the deserialized object, which is then serialized
		/// back onto the same ESHome record and saved.
		/// </summary>
		private ApiResult SaveWebSetting(Action<WebSetting> upd)
		{
			ESHomeRepo eshomeRepo = new ESHomeRepo();
			eshomeRepo.Connect(this.st, "", "");
			ESHome one = eshomeRepo.GetOne(true, false);
			WebSetting webSetting = string.IsNullOrEmpty(one.WebSetting) ? new WebSetting() : JsonConvert.DeserializeObject<WebSetting>(one.WebSetting);
			upd(webSetting);
			one.WebSetting = JsonConvert.SerializeObject(webSetting);
			if (!eshomeRepo.Save(one, false, false, false))
			{
				this.EchoError(eshomeRepo);
			}
			// The ESHome cache is read again with true after the save. GetDashBoards reads the
			// same cache with false.
			CacheHelper.GetESHome(this.st, true);
			return Api();
		}

		public ApiResult GetLoginSetting()
		{
			WebSetting webSetting = this.GetWebSetting();
			return Api(new
			{
				login = webSetting.Login
			});
		}

		/// <summary>
		/// ValidateInput(false) turns off MVC request validation, so posted login settings may
		/// contain markup.
		/// </summary>
		[ValidateInput(false)]
		public ApiResult SaveLoginSetting(LoginSetting setting)
		{
			// The result of SaveWebSetting is discarded, and a fresh empty result is returned.
			this.SaveWebSetting(delegate(WebSetting it)
			{
				it.Login = setting;
			});
			return Api();
		}

		[Auth("EveryOne")]
		public ApiResult GetDashBoards()
		{
			ESHome esHome = CacheHelper.GetESHome(this.st, false);
			ApiResult result;
			if (esHome.UseBI)
			{
				// BIUrl holds a JSON array of objects, and the first one's BIUrl is used. An empty
				// array gives a null url, so the links start at "/home/...".
				string url = JsonConvert.DeserializeAnonymousType(esHome.BIUrl, new[]
				{
					new
					{
						BIUrl = ""
					}
				}).Select(t => t.BIUrl).FirstOrDefault<string>();
				var source = BIHelper.GetDashBoardList(this.st).Select((KeyValuePair<int, string> t) => new
				{
					id = t.Key,
					name = t.Value,
					url = url + "/home/board?objId=" + t.Key + "&QZToken=" + this.st.loginInfo.authToken
				});
				var list = source.ToList();
				// A final entry with id 0 links to the embed page. Its name comes from resource
				// R80010, with a built-in default text as the fallback.
				list.Add(new
				{
					id = 0,
					name = Util.GetString(this.mRm, "R80010", "全部"),
					url = url + "/home/embed?QZToken=" + this.st.loginInfo.authToken
				});
				result = Api(list);
			}
			else
			{
				result = Api();
			}
			return result;
		}

		public ApiResult GetHome()
		{
			WebSetting webSetting = this.GetWebSetting();
			return Api(webSetting.Home);
		}

		public ApiResult SaveHome(HomeLayout layout)
		{
			return this.SaveWebSetting(delegate(WebSetting w)
			{
				w.Home = layout;
			});
		}

		public ApiResult GetLayout()
		{
			WebSetting webSetting = this.GetWebSetting();
			return Api(webSetting.Layout);
		}

		private cESApplication GetAppInfo()
		{
			ESApplicationRepo esapplicationRepo = new ESApplicationRepo();
			esapplicationRepo.Connect(this.st, "", "");
			return esapplicationRepo.GetOne(this.st.loginInfo.appId);
		}

		public ApiResult SaveLayout(WebSettingLayout layout)
		{
			return this.SaveWebSetting(delegate(WebSetting setting)
			{
				setting.Layout.Title = layout.Title;
				// A null Icon clears the stored icon. An empty string or an existing data URL
				// leaves the stored icon unchanged.
				if (layout.Icon == null)
				{
					setting.Layout.Icon = "";
				}
				else
				{
					if (!string.IsNullOrEmpty(layout.Icon) && !layout.Icon.StartsWith("data:image"))
					{
						// A file path is mapped from the app root. It is turned into a data URL
						// only if it resolves inside that root; otherwise the stored icon stays as
						// it was.
						string filename = Util.MapPath("~/" + layout.Icon);
						if (this.IsUnderAppRoot(filename))
						{
							setting.Layout.Icon = this.ToBase64(filename);
						}
					}
				}
				setting.Layout.Theme = layout.Theme;
				setting.Layout.MenuPosition = layout.MenuPosition;
				setting.Layout.Styles = layout.Styles;
				setting.Layout.TodoPosition = layout.TodoPosition;
				// The favicon file name depends on the lowercased st.db value. LastUpdTime is set
				// before GetFavIco receives the layout.
				string favIconFile = Util.MapPath("~/chart/static/favicon_" + this.st.db.ToLower() + ".ico");
				setting.Layout.LastUpdTime = DateTime.Now;
				Util.GetFavIco(setting.Layout, favIconFile);
			});
		}

		/// <summary>The picture file as a data URL.</summary>
		private string ToBase64(string filename)
		{
			// The extension goes into the MIME type. Example: "logo.png" gives "data:image/png",
			// and "ico" becomes "x-icon".
			string ext = Path.GetExtension(filename).TrimStart('.').ToLower();
			return "data:image/" + (ext == "ico" ? "x-icon" : ext) + ";base64," + Convert.ToBase64String(System.IO.File.ReadAllBytes(filename));
		}

		private bool IsUnderAppRoot(string filename)
		{
			// The root is normalized to end with exactly one separator, so "C:\app\" does not
			// match a file under "C:\apple\". The comparison ignores case.
			string root = Path.GetFullPath(Util.MapPath("~/")).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
			string full = Path.GetFullPath(filename);
			return full.StartsWith(root, StringComparison.OrdinalIgnoreCase);
		}

		public ApiResult GetAds()
		{
			ESSysSettingRepo esSysSettingRepo = new ESSysSettingRepo();
			esSysSettingRepo.Connect(this.st, "", "");
			cESSysSetting option = esSysSettingRepo.GetOption(false);
			List<Ad> list = null;
			if (!string.IsNullOrEmpty(option.Ads))
			{
				// Only ads with View equal to 1 are returned. The list stays null when the stored
				// option is empty.
				list = JsonConvert.DeserializeObject<List<Ad>>(option.Ads);
				if (list != null && list.Count > 0)
				{
					list = (from t in list
					where t.View == 1
					select t).ToList<Ad>();
				}
			}
			WebSetting webSetting = this.GetWebSetting();
			return Api(new
			{
				setting = webSetting.Ads, 
				ads = list
			});
		}

		public ApiResult SaveAds(List<Ad> ads)
		{
			this.SaveWebSetting(delegate(WebSetting it)
			{
				it.Ads = ads;
			});
			return Api();
		}

		/// <summary>
		/// UpdSubjectAuth stores Id and Name as user or role fields depending on AuthBy. It derives
		/// the department scope from DeptIds.
		/// </summary>
		public class AuthItemParam
		{
			public int AuthBy { get; set; }

			public int Id { get; set; }

			public string Name { get; set; }

			public int DeptScope { get; set; }

			public string DeptIds { get; set; }

			public string DeptNames { get; set; }
		}

		/// <summary>
		/// SaveSubject copies Id, Name, IsStart and FilterFldId. SaveDynamicSubject matches by Id
		/// and reads FilterFldId.
		/// </summary>
		public class SubjectItemParam
		{
			public int Id { get; set; }

			public string Name { get; set; }

			public int Type { get; set; }

			public bool IsStart { get; set; }

			public int FilterFldId { get; set; }
		}

		/// <summary>
		/// SaveSubject copies Id, Name and Dgn into the banner's DesignAcl. GetSubject fills Id,
		/// Name and Dgn when listing designers.
		/// </summary>
		public class DesignAuthParam
		{
			public int Id { get; set; }

			public string Name { get; set; }

			public bool Dgn { get; set; }

			public bool Qry { get; set; }

			public bool Rewrite { get; set; }

			public bool Map { get; set; }
		}
	}
}
