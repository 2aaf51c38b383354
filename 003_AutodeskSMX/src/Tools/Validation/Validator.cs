/*
 * Checks an analytical structural model and reports each problem it finds to an observer as a
 * ValidatorMessage of Error or Warning severity. RunValidation is the only public entry point. It
 * runs the support-connectivity check first, then the area-load outline check, then bar checks
 * (material, zero length, sections), panel checks (face geometry, panel sections), material
 * elastic constants, load cases and line loads, and finally overlapping bars. Several of these
 * steps are switched by ValidatorSettings flags. Findings are gathered first and sent afterwards:
 * plain lists for per-element problems, and dictionaries keyed by section id, so that one message
 * carries a section followed by every element that uses it. CheckSupports labels connected groups
 * of nodes, marks the groups reached from supports, then spreads support through touching bars and
 * panels, caching PanelGeometry objects per panel id in an instance field.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Media.Media3D;
using Autodesk.SMX.Core;
using Autodesk.SMX.Core.Schema;
using Schema = Autodesk.SMX.Core.Schema;

namespace Autodesk.SMX.Tools.Validation
{
	/// <summary>
	/// Nothing in the class assigns _settings after the field initializer, so every check runs with
	/// the ValidatorSettings defaults. The panel geometry cache lives on the instance and is kept
	/// between RunValidation calls on the same object.
	/// </summary>
	public class Validator
	{
		/// <summary>
		/// Receives every message produced by RunValidation and its helpers. Messages are sent one
		/// at a time as each check finishes, not in one batch at the end.
		/// </summary>
		private IObserver _observer;
		private Model _model;
		private ValidatorSettings _settings = new ValidatorSettings();
		/// <summary>
		/// Lazily created cache of PanelGeometry keyed by panel id, filled only by
		/// GetPanelGeometry. It is never cleared, so changing panel geometry between runs on the
		/// same Validator leaves stale entries in it.
		/// </summary>
		private Dictionary<long, PanelGeometry> _Panels;
		
		/// <summary>
		/// Only stores the references. No checking happens until RunValidation is called.
		/// </summary>
		public Validator(Model model, IObserver observer)
		{
			_observer = observer;
			_model = model;
		}
		
		/// <summary>
		/// Messages come out in this order: support messages, area-load outline warnings, bar
		/// messages, panel messages, material messages, load messages, overlapping bars. A model
		/// with no bars and no panels still goes through every later step.
		/// </summary>
		public void RunValidation()
		{
			double eps = Geometry.Eps;
			// The error is reported, but execution goes on. The remaining checks then mostly find
			// nothing, while the load-case check still runs.
			if (_model.Data.Bars.Count() == 0 && _model.Data.Panels.Count() == 0)
			{
				_observer.Message(new ValidatorMessage(ValidatorMessage.Messages.NoAnalyticalModel, Message.MessageType.Error));
			}
			
			// CheckSupports sends its own messages straight to the observer, so they come before
			// anything collected below.
			if (_settings.CheckSupports)
			{
			    CheckSupports(_model, _observer);
			}

			// Each list gets one entry per offending bar. A single bar can be in several lists,
			// for example with a missing material and a zero length.
			List<Element> NoMaterialBars = new List<Element>();
			List<Element> ZeroLenBars = new List<Element>();
			List<Element> NoSectionBars = new List<Element>();

			// Each value list starts with the section element itself, followed by every bar using
			// it. A section used by three bars yields a list of four elements and one message.
			Dictionary<long, List<Element>> IncorrectSectionBars = new Dictionary<long, List<Element>>();
			Dictionary<long, List<Element>> IncorrectBars = new Dictionary<long, List<Element>>();
			Dictionary<long, List<Element>> IncompleteSectionBars = new Dictionary<long, List<Element>>();

			// Runs every time; only the section block inside depends on a setting.
			foreach (var bar in _model.Data.Bars)
			{
				// The bar is still checked for length and section after a missing material is
				// found.
				if (!_model.Data.MaterialsById.ContainsKey(bar.MaterialId))
					NoMaterialBars.Add(bar);

				// Both StartNode and EndNode must exist in NodesById, because the dictionary
				// indexer throws KeyNotFoundException for a missing key.
				Vector3D vector = Schema.SMXModel.Node2Point3D(_model.Data.NodesById[bar.StartNode]) - Schema.SMXModel.Node2Point3D(_model.Data.NodesById[bar.EndNode]);
				// Uses the same tolerance as every other geometric test here. For example, end
				// nodes at (0,0,0) and (0,0,Eps/2) give a length below Eps, so the bar is listed
				// as zero length.
				if (vector.Length < eps)
					ZeroLenBars.Add(bar);
				
			    // With CheckSections off, no bar is tested for a missing or invalid section.
			    if (_settings.CheckSections)
			    {
					Schema.Section section;
    				if (_model.Data.SectionsById.TryGetValue(bar.SectionId, out section))
    				{
						bool NoSection = false;
						bool TaperedNotSupported = false;
						bool NotSupported = false;

    					if (section is Schema.SectionDB)
						{
							Schema.SectionDB section_db = section as Schema.SectionDB;
							// Because && binds tighter than ||, this reads as (all three RODim
							// values below eps) || (Database is empty). A section with real
							// dimensions but an empty Database therefore counts as incomplete.
							if (section_db.RODim1 < eps && section_db.RODim2 < eps && section_db.RODim3 < eps || section_db.Database == "")
    							NoSection = true;
						}
					    else if (section is Schema.SectionParam)
					    {
						    Schema.SectionParam section_par = (section as Schema.SectionParam);
						    // An undefined parametric type is treated as incomplete. The
						    // Par_Undefined case in the switch below adds no further flag.
						    if (section_par.SectionType == Schema.SectionType.Par_Undefined)
							    NoSection = true;

						    // Without this setting, a parametric section is only checked for an
						    // undefined type, and Fabric or MetalWire materials are not examined.
						    if (_settings.CheckRSANotSupportedSections)
						    {
							    // Taper is decided by the runtime type of the section object, not
							    // by any field value.
							    var isTapered = section_par is Schema.SectionParamTapered;
							    // Each case lists the material types rejected for that shape. For
							    // example, a Par_Rectangle with Concrete sets NotSupported, and
							    // also TaperedNotSupported when the section is a
							    // SectionParamTapered. Steel or Undefined rectangles pass. Shapes
							    // with no case, or a material not named in a case, leave all three
							    // flags false.
							    switch (section_par.SectionType)
							    {
										case Schema.SectionType.Par_Angle:
								    		if (section_par.MaterialType == Schema.MaterialType.Undefined)
									    		NotSupported = true;
								    		break;
								    	case Schema.SectionType.Par_AngleDf:
											if (section_par.MaterialType == Schema.MaterialType.Undefined)
									    		NotSupported = true;
											break;
								    	case Schema.SectionType.Par_Channel:
											if (section_par.MaterialType == Schema.MaterialType.Undefined)
									    		NotSupported = true;
								    		break;
										// Unlike the other shapes, an I-beam with an undefined
										// material is rejected only when it is not tapered.
										case Schema.SectionType.Par_IBeam:
											if (section_par.MaterialType == Schema.MaterialType.Undefined && !isTapered)
									    		NotSupported = true;
						    				break;
								    	// The only shape here rejected for Steel alone; Undefined
								    	// and Concrete Zee sections pass.
								    	case Schema.SectionType.Par_Zee:
											if (section_par.MaterialType == Schema.MaterialType.Steel)
									    		NotSupported = true;
						    				break;
						    			case Schema.SectionType.Par_SteelPipe:
											if (section_par.MaterialType == Schema.MaterialType.Undefined)
											{
									    		NotSupported = true;
											}
									    	else if (section_par.MaterialType == Schema.MaterialType.Concrete)
											{
									    		if (isTapered)
									    			TaperedNotSupported = true;

									    		NotSupported = true;
											}
											break;
									    case Schema.SectionType.Par_HollowRectangle:
											if (section_par.MaterialType == Schema.MaterialType.Undefined)
											{
									    		NotSupported = true;
											}
						    				else if (section_par.MaterialType == Schema.MaterialType.Concrete)
						    				{
									    		if (isTapered)
									    			TaperedNotSupported = true;

									    		NotSupported = true;
											}
											break;
						    			case Schema.SectionType.Par_Rectangle:
									    	if (section_par.MaterialType == Schema.MaterialType.Concrete)
											{
									    		if (isTapered)
									    			TaperedNotSupported = true;

									    		NotSupported = true;
											}
						    				break;
						    			case Schema.SectionType.Par_Circle:
									    	if (section_par.MaterialType == Schema.MaterialType.Undefined)
											{
									    		NotSupported = true;
											}
											else if (section_par.MaterialType == Schema.MaterialType.Concrete)
											{
									    		if (isTapered)
									    			TaperedNotSupported = true;

									    		NotSupported = true;
											}
											break;
						    			case Schema.SectionType.Par_RRectangle:
									    	if (section_par.MaterialType == Schema.MaterialType.Undefined)
											{
									    		NotSupported = true;
											}
											break;
						    			// Undefined, Concrete and Steel are all rejected for this
						    			// shape; only the Concrete branch also looks at taper.
						    			case Schema.SectionType.Par_SquareFrame:
									    	if (section_par.MaterialType == Schema.MaterialType.Undefined)
											{
									    		NotSupported = true;
											}
									    	else if (section_par.MaterialType == Schema.MaterialType.Concrete)
											{
									    		if (isTapered)
						    						TaperedNotSupported = true;

									    		NotSupported = true;
						    				}
											else if (section_par.MaterialType == Schema.MaterialType.Steel)
											{
									    		NotSupported = true;
											}
											break;
						    			case Schema.SectionType.Par_Trapezoidal:
									    	if (section_par.MaterialType == Schema.MaterialType.Undefined)
											{
									    		NotSupported = true;
											}
											break;
						    			// Concrete and Steel tees both set TaperedNotSupported
						    			// when tapered, so a tapered steel tee is reported in both
						    			// IncorrectBars and IncorrectSectionBars.
						    			case Schema.SectionType.Par_Tee:
									    	if (section_par.MaterialType == Schema.MaterialType.Undefined)
											{
									    		NotSupported = true;
											}
											else if (section_par.MaterialType == Schema.MaterialType.Concrete)
											{
									    		if (isTapered)
									    			TaperedNotSupported = true;

									    		NotSupported = true;
											}
											else if (section_par.MaterialType == Schema.MaterialType.Steel)
											{
									    		if (isTapered)
									    			TaperedNotSupported = true;

									    		NotSupported = true;
											}
						    				break;
						    			case Schema.SectionType.Par_Trapecia:
										    if (section_par.MaterialType == Schema.MaterialType.Concrete)
											{
									    		if (isTapered)
									    			TaperedNotSupported = true;

									    		NotSupported = true;
											}
											break;
						    			case Schema.SectionType.Par_SteelSection:
											if (section_par.MaterialType == Schema.MaterialType.Concrete)
											{
									    		if (isTapered)
									    			TaperedNotSupported = true;

									    		NotSupported = true;
											}
											break;
						    			// For a concrete Z section, the taper flag is also gated
						    			// on the bar's structural type: only Pure_Bending bars add
						    			// the tapered warning, but every concrete Z is rejected.
						    			case Schema.SectionType.Par_Z:
									    	if (section_par.MaterialType == Schema.MaterialType.Undefined)
											{
									    		NotSupported = true;
											}
											else if (section_par.MaterialType == Schema.MaterialType.Concrete)
											{
												if (bar.StructuralType == BarStructuralType.Pure_Bending)
												{
													if (isTapered)
														TaperedNotSupported = true;
												}

									    		NotSupported = true;
											}
						    				break;
						    			case Schema.SectionType.Par_Wall:
											if (section_par.MaterialType == Schema.MaterialType.Concrete)
											{
									    		if (isTapered)
									    			TaperedNotSupported = true;

									    		NotSupported = true;
											}
                                            break;
						    			case Schema.SectionType.Par_ColdFormedShape:
									    	if (section_par.MaterialType == Schema.MaterialType.Undefined)
											{
									    		NotSupported = true;
											}
											break;
						    			case Schema.SectionType.Par_Timber:
											if (section_par.MaterialType == Schema.MaterialType.Concrete)
											{
									    		if (isTapered)
									    			TaperedNotSupported = true;

									    		NotSupported = true;
											}
						    				break;
						    			// Rejected whatever the material type.
						    			case Schema.SectionType.Par_SteelFrame:
						    				NotSupported = true;
											break;
						    			case Schema.SectionType.Par_Undefined:
							    			break;
						    			}

						    			// Fabric or MetalWire sections that no case rejected are
						    			// treated as incomplete rather than unsupported. This test
						    			// is reached only when CheckRSANotSupportedSections is on.
						    			if (!NotSupported)
											if (section_par.MaterialType == Schema.MaterialType.Fabric || 
												section_par.MaterialType == Schema.MaterialType.MetalWire)
									    		NoSection = true;
							    }
					    }
						else
						{
							// A section that is neither SectionDB nor SectionParam counts as
							// incomplete.
							NoSection = true;
						}

						// The if/else-if puts a bar in at most one of IncompleteSectionBars and
						// IncorrectBars. The tapered test below is a separate if, so a tapered
						// rejected bar appears in both IncorrectBars and IncorrectSectionBars.
						if (NoSection)
						{
    						// The first bar found for a section creates its list headed by the
    						// section; each later bar with the same section id is appended to that
    						// list.
    						if (!IncompleteSectionBars.ContainsKey(section.Id)) 
								IncompleteSectionBars.Add(section.Id, new List<Element>{section});
    						IncompleteSectionBars[section.Id].Add(bar);
    					}
    					else if (NotSupported)
						{
    						if (!IncorrectBars.ContainsKey(section.Id)) 
								IncorrectBars.Add(section.Id, new List<Element>{section});
    						IncorrectBars[section.Id].Add(bar);
    					}

						// TaperedNotSupported is only ever set together with NotSupported in the
						// switch above, so the second condition adds no further restriction.
						if (TaperedNotSupported && NotSupported)
						{
							if (!IncorrectSectionBars.ContainsKey(section.Id))
								IncorrectSectionBars.Add(section.Id, new List<Element> {section});
							IncorrectSectionBars[section.Id].Add(bar);
						}
    				}
    				else
					    NoSectionBars.Add(bar);
			    }
			}

			// Runs after the bar scan but before any bar message is sent, so its warnings come
			// before the bar errors.
			if (_settings.CheckAreaLoadBoundary)
			{
				CheckAreaLoadBoundary(_model, _observer);
			}

			// Each of these three lists produces at most one message, holding every offending bar.
			if (NoMaterialBars.Count > 0)
				_observer.Message(new ValidatorMessage(ValidatorMessage.Messages.NoMaterialAssignedForBar, Message.MessageType.Error, NoMaterialBars));

			if (ZeroLenBars.Count > 0)
				_observer.Message(new ValidatorMessage(ValidatorMessage.Messages.ZeroLenBar, Message.MessageType.Error, ZeroLenBars));

			if (NoSectionBars.Count > 0)
				_observer.Message(new ValidatorMessage(ValidatorMessage.Messages.NoSectionAssignedForBar, Message.MessageType.Error, NoSectionBars));
			
			// One error message per distinct section id. Each message's element list starts with
			// the section and then its bars.
			for (int i = 0; i < IncompleteSectionBars.Count; i++)
				_observer.Message(new ValidatorMessage(ValidatorMessage.Messages.SectionWithIncompletedInformationIsAssignedForBar, Message.MessageType.Error, IncompleteSectionBars.ElementAt(i).Value));

			for (int i = 0; i < IncorrectBars.Count; i++)
				_observer.Message(new ValidatorMessage(ValidatorMessage.Messages.SectionWithNoPropertiesIsAssignedForBar, Message.MessageType.Error, IncorrectBars.ElementAt(i).Value));

			// The tapered-section findings are the only warnings among the bar section checks; the
			// others are errors.
			for (int i = 0; i < IncorrectSectionBars.Count; i++)
				_observer.Message(new ValidatorMessage(ValidatorMessage.Messages.IncorrectSectionAssignedForBar, Message.MessageType.Warning, IncorrectSectionBars.ElementAt(i).Value));

			// Plain lists for panel-level problems. The dictionaries below group panels by panel
			// section id, with the section first in each list.
			var NoPanelSectionPanels = new List<Element>();
			var IncorrectPanelAreaPanels = new List<Element>();

			var IncorrectPanelSectionPanels = new Dictionary<long, List<Element>>();
			var ZeroThicknessPanelSectionPanels = new Dictionary<long, List<Element>>();

			foreach (var panel in _model.Data.Panels)
			{
				// Each face must have three non-collinear nodes; otherwise the panel is listed
				// once and its remaining faces are skipped.
				if (_settings.CheckAreaPanels)
				{
					// The scan keeps the first two nodes found, then looks for a later node that
					// is not collinear with them. For example, nodes (0,0,0), (1,0,0), (2,0,0),
					// (2,1,0): the third is collinear with the first two, and the fourth completes
					// the triple. If all nodes lie on one line, points2 stays at two and the panel
					// is flagged.
					foreach (var face in panel.Faces)
					{
						var points = face.GetNodesWithTessellation();
						List<Point3D> points2 = new List<Point3D>();
						Vector3D normal = new Vector3D(0, 0, 1);
						foreach (long point in points)
						{
							// Node ids missing from NodesById are skipped instead of throwing, so
							// a face whose nodes are mostly missing can fall short of three
							// points.
							if (_model.Data.NodesById.ContainsKey(point))
							{
								var node = _model.Data.NodesById[point];
								Point3D p = new Point3D(node.X, node.Y, node.Z);
								if (points2.Count < 2)
									points2.Add(p);
								else
								{
									// Both vectors start at the second kept point, so the test
									// measures the angle at that point between the first point and
									// the candidate.
									Vector3D v1 = points2[0] - points2[1];
									Vector3D v2 = p - points2[1];
									// After normalizing, the cross product length equals the sine
									// of the angle between the two directions. The Eps test
									// therefore depends on the angle only, not on how long the
									// edges are.
									v1.Normalize();
									v2.Normalize();
									Vector3D crossProduct = Vector3D.CrossProduct(v1, v2);
									if (crossProduct.Length > Geometry.Eps)
									{
										points2.Add(p);
										normal = Vector3D.CrossProduct(v1, v2);
										normal.Normalize();
										break;
									}
								}
							}
						}
						// Fewer than three points means the face has no plane. One bad face is
						// enough to list the panel, and the break stops further faces of that
						// panel from adding it again.
						if (points2.Count != 3)
						{
							IncorrectPanelAreaPanels.Add(panel);
							break;
						}
					}
				}

				// Shell panels are exempt from every panel-section check: a missing section, a
				// missing material and a zero thickness are all ignored for them.
				if (!_model.Data.PanelSectionsById.ContainsKey(panel.PanelSectionId))
			    {
				    if (panel.StructuralType != PanelStructuralType.Shell)
					    NoPanelSectionPanels.Add(panel);
			    }
			    else
			    {
					if (panel.StructuralType != PanelStructuralType.Shell)
					{
						// The section exists here, so its indexer is safe. Only the section's
						// material reference is checked for existence.
						if (!_model.Data.MaterialsById.ContainsKey(_model.Data.PanelSectionsById[panel.PanelSectionId].MaterialId))
						{
							if (!IncorrectPanelSectionPanels.ContainsKey(panel.PanelSectionId))
								IncorrectPanelSectionPanels.Add(panel.PanelSectionId, new List<Element> { _model.Data.PanelSectionsById[panel.PanelSectionId] });
							IncorrectPanelSectionPanels[panel.PanelSectionId].Add(panel);
						}

						// A thickness below eps, including zero and negative values, is reported.
						// A panel can appear under both the material check and the thickness check
						// for the same section.
						if (_model.Data.PanelSectionsById[panel.PanelSectionId].Thickness < eps)
						{
							if (!ZeroThicknessPanelSectionPanels.ContainsKey(panel.PanelSectionId))
								ZeroThicknessPanelSectionPanels.Add(panel.PanelSectionId, new List<Element> { _model.Data.PanelSectionsById[panel.PanelSectionId] });
							ZeroThicknessPanelSectionPanels[panel.PanelSectionId].Add(panel);
						}
					}
				}
			}

			// The panel area problem is a warning, while the panel-section problems are errors.
			if (IncorrectPanelAreaPanels.Count > 0)
				_observer.Message(new ValidatorMessage(ValidatorMessage.Messages.IncorrectPanelArea, Message.MessageType.Warning, IncorrectPanelAreaPanels));
			
			if (NoPanelSectionPanels.Count > 0)
				_observer.Message(new ValidatorMessage(ValidatorMessage.Messages.NoPanelSectionAssignedForPanel, Message.MessageType.Error, NoPanelSectionPanels));
			
			for (int i = 0; i < IncorrectPanelSectionPanels.Count; i++)
				_observer.Message(new ValidatorMessage(ValidatorMessage.Messages.IncorrectPanelSectionAssignedForPanel, Message.MessageType.Error, IncorrectPanelSectionPanels.ElementAt(i).Value));
			
			for (int i = 0; i < ZeroThicknessPanelSectionPanels.Count; i++)
				_observer.Message(new ValidatorMessage(ValidatorMessage.Messages.IncorrectThicknessInPanelSection, Message.MessageType.Error, ZeroThicknessPanelSectionPanels.ElementAt(i).Value));

			// Every material is checked, but a message is sent only when at least one bar or panel
			// uses that material.
			foreach (var material in _model.Data.Materials)
			{
				// MaterialOK is false for null materials and for Fabric or MetalWire, which skip
				// the elastic checks and go to the else branch.
				if (MaterialOK(material))
				{
					// The list starts with the material and then gets the bars and the panels that
					// use it. A count above one therefore means at least one user exists.
					if (material.E <= 0)
					{
						List<Element> WrongYoungModulus = new List<Element> {};
						WrongYoungModulus.Add(material);
						addObjectsWithMater(WrongYoungModulus, material.Id, _model.Data);

						if (WrongYoungModulus.Count > 1)
							_observer.Message(new ValidatorMessage(ValidatorMessage.Messages.WrongMaterialYoungModulus, Message.MessageType.Error, WrongYoungModulus));
					}

					// Poisson's ratio must lie strictly between 0 and 0.5: 0.3 passes, while 0,
					// 0.5 and -0.1 are reported.
					if (material.NU <= 0 || material.NU >= 0.5)
					{
						List<Element> WrongPoissonCoefficient = new List<Element> { };
						WrongPoissonCoefficient.Add(material);
						addObjectsWithMater(WrongPoissonCoefficient, material.Id, _model.Data);

						if (WrongPoissonCoefficient.Count > 1)
							_observer.Message(new ValidatorMessage(ValidatorMessage.Messages.WrongMaterialPoissonCoefficient, Message.MessageType.Error, WrongPoissonCoefficient));
					}
				}
				else
				{
					// Bars and panels that use the material are reported in two separate messages,
					// each sent only if it has users. A new list is built for the panels so the
					// bar message keeps its own contents.
					var NoType = new List<Element>();
					NoType.Add(material);
					addBarsWithMater(NoType, material.Id, _model.Data);
					if (NoType.Count > 1)
						_observer.Message(new ValidatorMessage(ValidatorMessage.Messages.IncorrectMaterialAssignedForBar, Message.MessageType.Error, NoType));

					NoType = new List<Element>();
					NoType.Add(material);
					addPanelsWithMater(NoType, material.Id, _model.Data);
					if (NoType.Count > 1)
						_observer.Message(new ValidatorMessage(ValidatorMessage.Messages.IncorrectMaterialAssignedForPanel, Message.MessageType.Error, NoType));
				}
			}
			
			// The checks are exclusive: with no load cases, loads are not examined at all, and
			// with no loads, the line-load check is skipped.
			if(_model.Data.LoadCases.Count <= 0)
				_observer.Message(new ValidatorMessage(ValidatorMessage.Messages.NoLoadCases, Message.MessageType.Error));
			else if(_model.Data.Loads.Count <= 0)
				_observer.Message(new ValidatorMessage(ValidatorMessage.Messages.NoLoads, Message.MessageType.Warning));
			else
			{
				var loads = new List<Element>();
				foreach (var load in _model.Data.Loads)
				{
					// Only LineLoad instances are examined; all other load types are ignored here.
					if(load is LineLoad)
					{
						bool nodesDiff = false;
						LineLoad line = load as LineLoad;
						// The loop stops at the first pair of neighbouring node ids that differ.
						// Node lists [5,5,5] and [5] leave nodesDiff false and are reported, while
						// [5,7] is not.
						for(int i = 1; i < line.Nodes.Count; i++)
						{
							if(line.Nodes[i-1] != line.Nodes[i])
							{
								nodesDiff = true;
								break;
							}
						}
						if (!nodesDiff)
							loads.Add(load);
					}
				}
				if (loads.Count > 0)
					_observer.Message(new ValidatorMessage(ValidatorMessage.Messages.ZeroLenLinearLoad, Message.MessageType.Warning, loads));
			}

			// Overlap detection runs last, so its message is always the final one.
			if (_settings.CheckOverlappingBars)
			{
				CheckOverlappingBars(_model, _observer);
			}
         }
         
		/// <summary>
		/// Appends to the caller's list rather than returning a new one, so callers seed the list
		/// with the material first and compare the count with one.
		/// </summary>
		private void addBarsWithMater(List<Element> smxElements, long materialId, SMXModel model)
		{
			foreach (var bar in model.Bars)
			{
				if (bar.MaterialId == materialId)
					smxElements.Add(bar);
			}
		}
		
		/// <summary>
		/// Panels link to a material only through their panel section; panels whose section id is
		/// missing are skipped rather than throwing.
		/// </summary>
		private void addPanelsWithMater(List<Element> smxElements, long materialId, SMXModel model)
		{
			foreach (var panel in model.Panels)
			{
				if (model.PanelSectionsById.ContainsKey(panel.PanelSectionId) && model.PanelSectionsById[panel.PanelSectionId].MaterialId == materialId)
					smxElements.Add(panel);
			}
		}
		
		/// <summary>
		/// Bars are appended before panels, so in each message the material comes first, then its
		/// bars, then its panels.
		/// </summary>
		private void addObjectsWithMater(List<Element> smxElements, long materialId, SMXModel model)
		{
			addBarsWithMater(smxElements, materialId, model);
			addPanelsWithMater(smxElements, materialId, model);
		}
		
         /// <summary>
         /// Returns false for null, Fabric and MetalWire; any other material type, including
         /// Undefined, counts as acceptable.
         /// </summary>
         private bool MaterialOK(Schema.Material material)
        {
            bool bOK = false;
            if ((material != null) && (material.MaterialType != MaterialType.Fabric) && (material.MaterialType != MaterialType.MetalWire))
                bOK = true;

            return bOK;
        }

        /// <summary>
        /// For each bar, only bars returned by the box query are compared, and every segment of the
        /// first bar's tessellated node chain is tested against every segment of the other's. Each
        /// overlapping pair is found from both sides, so both bars are listed. A bar overlapping
        /// two others appears twice in the list.
        /// </summary>
        private void CheckOverlappingBars(Model model, IObserver observer)
        {
            List<Element> OB = new List<Element>();

            for (int i = 0; i < model.Data.Bars.Count; i++)
            {
                // The query can return the bar itself, which the Id test below skips.
                var IntersectedBars = model.Data.GetElementsIntersectBox<Schema.Bar>(model.Data.Bars[i].GetBox3D(model.Data));
                var CoordList1 = model.Data.Bars[i].GetAllNodesWithTessallation();

                foreach (var GetIntersectedBar in IntersectedBars)
                {
                    if (model.Data.Bars[i].Id != GetIntersectedBar.Id)
                    {
                        var CoordList2 = GetIntersectedBar.GetAllNodesWithTessallation();

                        for (int j = 0; j < CoordList1.Count() - 1; j++)
                        {
                            for (int k = 0; k < CoordList2.Count() - 1; k++)
                            {
                                if (Geometry.DoSegmentsContainCommonSubsegment(CoordList1.ElementAt(j), CoordList1.ElementAt(j + 1), CoordList2.ElementAt(k), CoordList2.ElementAt(k + 1), model.Data))
                                {
                                    OB.Add(GetIntersectedBar);
                                    // Pushing j past its limit ends the outer segment loop as
                                    // well, so each pair is added at most once per outer bar.
                                    j = CoordList1.Count();
                                    break;
                                }
                            }
                        }
                    }
                }
            }
            if (OB.Count > 0)
                observer.Message(new ValidatorMessage(ValidatorMessage.Messages.OverlappingBars, Message.MessageType.Error, OB));
        }

        /// <summary>
        /// Uses a two-phase flood. First, nodes are labelled by connected component over bars,
        /// panel edges and rigid links, and components touching a support are cleared to -1. Then
        /// support spreads through elements found by box queries, and after that through
        /// element-to-element intersections. Components still unsupported are reported as warnings,
        /// one per component, and a model with no supports at all gets a single error.
        /// </summary>
        private void CheckSupports(Model model, IObserver observer)
        {
            // We need at least one node in the model in order to make sense of all this.
		    if (model.Data.Nodes.Count <= 0) return;

            // Any supports?
            bool FullySupported = false;
            // Any one kind of support is enough to enter the graph analysis; with none, the else
            // branch reports the whole structure as unsupported.
            if (model.Data.PointSupports.Count > 0 ||
                model.Data.LineSupports.Count > 0 ||
                model.Data.AreaSupports.Count > 0)
            {
                // Let me first renumber all assigned nodes so they are always starting at zero and are sequential.
                int NC = model.Data.NodesById.Keys.Count;

                Dictionary<long, long> ri = new Dictionary<long, long>();   // From actual IDs to 0...n
                Dictionary<long, long> ri2 = new Dictionary<long, long>();  // From 0...n to actual IDs

                // First create a dictionary with Original Node IDs to RIDs
                for (int i = 0; i < NC; i++)
                {
                    // Dense indices follow the key order of NodesById. For example, ids 10, 20 and
                    // 35 map to 0, 1 and 2, so arrays of length NC can replace lookups by id.
                    long id = model.Data.NodesById.Keys.ElementAt(i);
                    ri.Add(id, i);
                    ri2.Add(i, id);
                }

                // Generate the matrix structure data
                List<long>[] S = new List<long>[NC];    // This one will show all connections between the nodes
                for (int i = 0; i < NC; i++)
                {
                    S[i] = new List<long>();
                }

                // Parse all assigned Bars and add connections accordingly
                for (int i = 0; i < model.Data.Bars.Count; i++)
                {
                    // Each consecutive pair in the tessellated chain becomes an undirected edge in
                    // both adjacency lists. Every node of the chain must be in NodesById, or the
                    // ri indexer throws.
                    var LL = model.Data.Bars[i].GetAllNodesWithTessallation();
                    for (int j = 0; j < LL.Count() - 1; j++)
                    {
                        long n1 = ri[LL.ElementAt(j)];
                        long n1p = ri[LL.ElementAt(j + 1)];
                        S[n1].Add(n1p);
                        S[n1p].Add(n1);
                    }
                }
                
                // Parse all assigned Panels and add connections accordingly
                for (int i = 0; i < model.Data.Panels.Count; i++)
                {
                    for (int e = 0; e < model.Data.Panels[i].Faces.Count; e++)
                    {
                        // Face nodes form a closed ring: for [a,b,c] the edges are a-b, b-c and
                        // c-a. The same edge may be added twice when a bar runs along a panel
                        // edge, which the traversal tolerates.
                        var LL = model.Data.Panels[i].Faces[e].GetNodesWithTessellation();
                        for (int j = 0; j < LL.Count(); j++)
                        {
                            long n1 = ri[LL.ElementAt(j)];
                            // The wrap to index 0 closes the ring on the last node.
                            long n1p = ri[LL.ElementAt(j + 1 < LL.Count() ? j + 1 : 0)];
                            S[n1].Add(n1p);
                            S[n1p].Add(n1);
                        }
                    }
                }

                // Parse all RigidLinks and add connections accordingly
                for (int i = 0; i < model.Data.RigidLinks.Count; i++)
                {
                    // A rigid link joins its two end nodes directly, so nodes tied only by links
                    // fall in the same component.
                    long n1 = ri[model.Data.RigidLinks[i].StartNode];
                    long n1p = ri[model.Data.RigidLinks[i].EndNode];
                    S[n1].Add(n1p);
                    S[n1p].Add(n1);
                }

                // This will hold the group (color) of each node - the disconnected sub-grids
                long[] Colors = new long[model.Data.Nodes.Count];
                // and an auxilary structure to hold the pointer in each "middleman" cell
                long[] LocalPointers = new long[model.Data.Nodes.Count];
                // -1 in Colors means not yet visited. LocalPointers holds the index of the next
                // neighbour of each node still to visit, starting at -1 for nodes with no
                // neighbours.
                for (int i = 0; i < NC; i++)
                {
                    Colors[i] = -1;
                    LocalPointers[i] = S[i].Count > 0 ? 0 : -1;
                }
                List<long> wrkSeed = new List<long>();
                // Now parse all of the grid grouping them into colors
                for (int i = 0; i < NC; i++)
                {
                    // Each unvisited node starts a new component labelled with its own index. The
                    // queue head is processed one neighbour per pass until its pointer runs out,
                    // then removed. For edges 0-1 and 1-2 with node 3 isolated, Colors becomes
                    // [0,0,0,3].
                    if (Colors[i] < 0)
                    {
                        wrkSeed.Add(i);
                        Colors[i] = i;

                        // While there is work
                        while (wrkSeed.Count > 0)
                        {
                            // Queue entries and pointers are longs, so they are converted to use
                            // as array and list indices.
                            int c = Convert.ToInt32(wrkSeed[0]);
                            if (LocalPointers[c] >= 0)
                            {
                                // Reading one neighbour per pass lets the head stay in the queue
                                // until all of its edges have been consumed.
                                long n1p = S[c][Convert.ToInt32(LocalPointers[c])];
                                // After the last neighbour the pointer becomes -1, so the next
                                // pass removes the node from the queue. Duplicate edges only
                                // revisit nodes that are already coloured.
                                LocalPointers[c] = LocalPointers[c] < S[c].Count - 1 ? LocalPointers[c] + 1 : -1;
                                // There is a connection
                                if (Colors[n1p] < 0)
                                {
                                    Colors[n1p] = i;
                                    wrkSeed.Add(n1p);
                                }
                            }
                            else wrkSeed.Remove(c);
                        }
                    }
                }

                // Next - the actual supports/restraints (three independent types) - each marks its own color group as supported
                // The problem is that if there is a radical error in the model, we need to report it all at once - and thus
                // what I do is report supported vs unsupported and after removing a group of nodes under each of the "actual"
                // supports - I'll parse again
                // Point first
                for (int i = 0; i < model.Data.PointSupports.Count; i++)
                {
                    // From here on, -1 means supported, no longer unvisited. Clearing a component
                    // also makes later supports on the same component no-ops: with Colors
                    // [0,0,0,3] and a point support at node 1, the result is [-1,-1,-1,3].
                    long n1 = ri[model.Data.PointSupports[i].Node];
                    long n1c = Colors[n1];
                    if (n1c >= 0)
                    {
                        for (int j = 0; j < NC; j++)
                        {
                            if (Colors[j] == n1c) Colors[j] = -1;
                        }
                    }
                }
                // Then lines
                for (int i = 0; i < model.Data.LineSupports.Count; i++)
                {
                    for (int j = 0; j < model.Data.LineSupports[i].Nodes.Count; j++)
                    {
                        // Each node of a line support clears its own component, so one line
                        // support can bring in several disconnected components.
                        long n1 = ri[model.Data.LineSupports[i].Nodes[j]];
                        long n1c = Colors[n1];
                        if (n1c >= 0)
                        {
                            for (int k = 0; k < NC; k++)
                            {
                                if (Colors[k] == n1c) Colors[k] = -1;
                            }
                        }
                    }
                }
                // Then faces
                for (int i = 0; i < model.Data.AreaSupports.Count; i++)
                {
                    // Area supports clear every component touched by a node of their tessellated
                    // contour.
                    foreach (int p in model.Data.AreaSupports[i].Contour.GetNodesWithTessellation())
                    {
                        long n1 = ri[p];
						long n1c = Colors[n1];
                        if (n1c >= 0)
                        {
                            for (int j = 0; j < NC; j++)
                            {
                                if (Colors[j] == n1c) Colors[j] = -1;
                            }
                        }
                    }
                }

                // Now parse again and recolor by putting unsupported values onto the color of the supported end nodes
                bool WorkFound = false;
                // Repeats passes until one pass changes nothing. Each change turns at least one
                // component entirely to -1, so the number of passes is bounded by the number of
                // components.
                do
                {
                    WorkFound = false;                    
                    int i = 0;
                    for (; i < NC; i++)  // This will tell me if anything is still unsupported, if not, we are out
                    {
                        // Finds the first node still carrying a component label; if there is none,
                        // everything is supported and the loop exits through the else branch.
                        if (Colors[i] >= 0) break;
                    }
                    // This branch rescans every node, handling supported and unsupported nodes
                    // differently.
                    if (i < NC)     // Something is still unsupported - since we broke out of the for loop
                    {
                        for (i = 0; i < NC; i++)
                        {
                            // For a supported node, bars and panels found by a box query around it
                            // pull in any still-labelled component that one of their nodes belongs
                            // to. Support can therefore cross between elements that only meet in
                            // space, without sharing a node.
                            if (Colors[i] < 0)
                            {
                                int w;
                                // --> Now parse the model and try to find an unsupported end point touching a supported point
                                // BARS
                                var IntersectedBars = model.Data.GetElementsIntersectBox<Schema.Bar>(model.Data.NodesById[ri2[i]].GetBox3D());
                                foreach (var Bar in IntersectedBars)
                                {
                                    var LL = Bar.GetAllNodesWithTessallation();
                                    for (w = 0; w < LL.Count() - 1; w++)
                                    {
                                        long n1 = ri[LL.ElementAt(w)];
                                        if (Colors[n1] >= 0)
                                        {
                                            // Conflict resolve

                                            // All nodes in "alien" color will be taken over.
                                            long c_chosen = Colors[n1];
                                            long c_w = 0;
                                            for (; c_w < NC; c_w++)
                                            {
                                                if (Colors[c_w] == c_chosen)
                                                {
                                                    Colors[c_w] = -1;       // Make it "supported"
                                                    WorkFound = true;   // Something changed - try again
                                                }
                                            }
                                        }
                                    }
                                }
                                // Then panels
								var IntersectedPanels = model.Data.GetElementsIntersectBox<Schema.Panel>(model.Data.NodesById[ri2[i]].GetBox3D());
								foreach (var Panel in IntersectedPanels)
								{
									for (int c = 0; c < Panel.Faces.Count; c++)
									{
										var LL = Panel.Faces[c].GetNodesWithTessellation();
										for (w = 0; w < LL.Count() - 1; w++)
										{
											long n1 = ri[LL.ElementAt(w)];
											if (Colors[n1] >= 0)
											{
												// Conflict resolve

												// All nodes in "alien" color will be taken over.
												long c_chosen = Colors[n1];
												long c_w = 0;
												for (; c_w < NC; c_w++)
												{
													if (Colors[c_w] == c_chosen)
													{
														Colors[c_w] = -1;       // Make it "supported"
														WorkFound = true;   // Something changed - try again
													}
												}
											}
										}
									}
								}
                            }
                            else // Unsupported
                            {
                                // --> Now parse the model and try to find a supported end point touching an unsupported point
                                // BARS
                                var IntersectedBars = model.Data.GetElementsIntersectBox<Schema.Bar>(model.Data.NodesById[ri2[i]].GetBox3D());
                                // The mirror case: an unsupported node whose nearby element has
                                // any supported node hands its own whole component over to
                                // supported.
                                foreach (var Bar in IntersectedBars)
                                {
                                    var LL = Bar.GetAllNodesWithTessallation();
                                    int w = 0;
                                    for (; w < LL.Count() - 1; w++)
                                    {
                                        long n1 = ri[LL.ElementAt(w)];
                                        if (Colors[n1] < 0)
                                        {
                                            // Conflict resolve

                                            // All nodes in "alien" color will be taken over.
                                            long c_chosen = Colors[i];
                                            long c_w = 0;
                                            for (; c_w < NC; c_w++)
                                            {
                                                if (Colors[c_w] == c_chosen)
                                                {
                                                    Colors[c_w] = -1;       // Make it "supported"
                                                    WorkFound = true;   // Something changed - try again
                                                }                                                
                                            }
                                        }
                                    }
                                }
                                // PANELS
								var IntersectedPanels = model.Data.GetElementsIntersectBox<Schema.Panel>(model.Data.NodesById[ri2[i]].GetBox3D());
								foreach (var Panel in IntersectedPanels)
								{
									for (int c = 0; c < Panel.Faces.Count; c++)
									{
										var LL = Panel.Faces[c].GetNodesWithTessellation();
										int w = 0;
										for (; w < LL.Count() - 1; w++)
										{
											long n1 = ri[LL.ElementAt(w)];
											if (Colors[n1] < 0)
											{
												// Conflict resolve

												// All nodes in "alien" color will be taken over.
												long c_chosen = Colors[i];
												long c_w = 0;
												for (; c_w < NC; c_w++)
												{
													if (Colors[c_w] == c_chosen)
													{
														Colors[c_w] = -1;       // Make it "supported"
														WorkFound = true;   // Something changed - try again
													}
												}
											}
										}
									}
								}
                            }
                        }
                    }
                    else
                        FullySupported = true;    // Everything is supported - nothing to report

                } while (WorkFound);

                // Report unconnected structure - or valid structure...
                if (!FullySupported)
                {
                    // Take care of loose bars/panels
                    var SupportedBars = new List<long>();   // The original ID of the bars that are connected to a support
                    // Bars are classified after the flood: a bar counts as supported if any node
                    // of its chain is -1.
                    var UnsupportedBars = new List<long>();    // The original ID of the bars that are not connected to a support

                    // Faces are stored with their panel id, face index and first node. That first
                    // node is later used to group unsupported faces into components.
                    var SupportedFaces = new List<FaceInfo>();   // The original ID of the faces that are connected to a support
                    var UnsupportedFaces = new List<FaceInfo>();    // The original ID of the faces that are not connected to a support

                    // Parse all assigned Bars and sort them by support
                    for (int i = 0; i < model.Data.Bars.Count; i++)
                    {
                        var LL = model.Data.Bars[i].GetAllNodesWithTessallation();
                        bool bSupported = false;
                        for (int j = 0; j < LL.Count(); j++)
                        {
                            long ni = ri[LL.ElementAt(j)];
                            if (Colors[ni] < 0)
                            {
                                bSupported = true;
                                break;
                            }
                        }
                        if (bSupported)
                            SupportedBars.Add(model.Data.Bars[i].Id);
                        else
                            UnsupportedBars.Add(model.Data.Bars[i].Id);

                    }
                    // Parse all assigned Panels and sort their faces by support
                    for (int i = 0; i < model.Data.Panels.Count; i++)
                    {
                        for (int e = 0; e < model.Data.Panels[i].Faces.Count; e++)
                        {
                            // onode records the first node of the face, even if the scan stops
                            // early at a supported node.
                            long onode = -1;
                            bool bSupported = false;
                            var LL = model.Data.Panels[i].Faces[e].GetNodesWithTessellation();
                            for (int j = 0; j < LL.Count(); j++)
                            {
                                if (onode == -1) onode = LL.ElementAt(j);
                                long ni = ri[LL.ElementAt(j)];
                                if (Colors[ni] < 0)
                                {
                                    bSupported = true;
                                    break;
                                }
                            }
                            if (bSupported)
                                SupportedFaces.Add(new FaceInfo(model.Data.Panels[i].Id, e, onode));
                            else
                                UnsupportedFaces.Add(new FaceInfo(model.Data.Panels[i].Id, e, onode));
                        }
                    }

                    // The second phase uses actual geometric intersections between whole elements
                    // instead of node labels. It repeats while any element moved in the last pass
                    // and something remains unsupported.
                    bool bWork = true;               
                    while (bWork && ((UnsupportedBars.Count() > 0) || (UnsupportedFaces.Count() > 0)))
                    {
                        bWork = false;
                        // Parse all unsupported bars - move all of those that share at least one END NODE with a "support carrier bar"
                        for (int i = 0; i < UnsupportedBars.Count(); i++)
                        {
                            // Parse all other bars
                            var CL1 = model.Data.BarsById[UnsupportedBars[i]].GetAllNodesWithTessallation();
                            // The box query only narrows the candidates; the contour intersection
                            // below decides whether the bars actually touch.
                            var IntersectedBars = model.Data.GetElementsIntersectBox<Schema.Bar>(model.Data.BarsById[UnsupportedBars[i]].GetBox3D(model.Data));
                            // Parse all supported bars

                            foreach (var Bar in IntersectedBars)
                            {
                                if (SupportedBars.Contains(Bar.Id))
                                {
                                    var CL2 = Bar.GetAllNodesWithTessallation();
                                    // Any intersection point between the two tessellated chains
                                    // counts as a connection to the supported bar.
                                    var found = Geometry.GetIntersectionsWithContour3D(CL1, CL2, false, false, model.Data);

                                    if (found.Count > 0)
                                    {
                                        // This one should be moved into the supported list!
                                        SupportedBars.Add(UnsupportedBars[i]);
                                        // Remove from the unsupported list
                                        UnsupportedBars.RemoveAt(i);
                                        // RemoveAt shifts the later items down one place, so
                                        // stepping i back keeps the next bar from being skipped;
                                        // the break stops checking further candidates for the
                                        // moved bar.
                                        i--;

                                        // Change operating mode
                                        bWork = true;
                                        break;
                                    }
                                }
                            }
                        }

                        // Parse all unsupported faces - move all of those that share at least one EDGE with a "support carrier face"
                        for (int i = 0; i < UnsupportedFaces.Count(); i++)
                        {
                            // Built or fetched from the _Panels cache, so each panel's geometry is
                            // computed once per Validator.
                            var CurrentPanelGeometry = GetPanelGeometry(model.Data.PanelsById[UnsupportedFaces[i].panel], model.Data);

                            // Parse all other panels
                            var IntersectedPanels = model.Data.GetElementsIntersectBox<Schema.Panel>(model.Data.PanelsById[UnsupportedFaces[i].panel].GetBox3D(model.Data));
                            // Parse all supported panels
                            foreach (var Panel in IntersectedPanels)
                            {
                                var FaceInfoToCheck = new FaceInfo(Panel.Id);
                                // Supported faces are matched by panel id alone, so one supported
                                // face makes its whole panel a supporting candidate.
                                if (SupportedFaces.Any(f => f.panel == FaceInfoToCheck.panel))
                                {
                                    var CancidatePanelGeometry = GetPanelGeometry(model.Data.PanelsById[FaceInfoToCheck.panel], model.Data);
                                    // Any intersection between the two panel geometries moves the
                                    // whole face into the supported list.
                                    var found = CurrentPanelGeometry.GetIntersectionWithPanel(CancidatePanelGeometry);
                                    if (found.Count > 0)
                                    {
                                        // This one should be moved into the supported list!
                                        SupportedFaces.Add(UnsupportedFaces[i]);
                                        // Remove from the unsupported list
                                        UnsupportedFaces.RemoveAt(i);
                                        i--;

                                        // Change operating mode
                                        bWork = true;
                                        break;
                                    }
                                }
                            }
                        }

                        // And the other way round - all unsupported bars sharing an edge with a supported panel
                        for (int i = 0; i < UnsupportedBars.Count(); i++)
                        {
                            var ContourToCheckT = model.Data.BarsById[UnsupportedBars[i]].GetAllNodesWithTessallation();
                            // The bar's node chain is converted into the array form that the panel
                            // edge test takes.
                            var ContourToCheck = Geometry.GetDoubleArray(ContourToCheckT.ToList(), model.Data);

                            // Parse all other panels
                            var IntersectedPanels = model.Data.GetElementsIntersectBox<Schema.Panel>(model.Data.BarsById[UnsupportedBars[i]].GetBox3D(model.Data));
                            // Parse all supported panels
                            foreach (var Panel in IntersectedPanels)
                            {
                                var FaceInfoToCheck = new FaceInfo(Panel.Id);
                                if (SupportedFaces.Any(f => f.panel == FaceInfoToCheck.panel))
                                {
                                    var CancidatePanelGeometry = GetPanelGeometry(model.Data.PanelsById[FaceInfoToCheck.panel], model.Data);
                                    // Only contact with the supported panel's external edge counts
                                    // for a bar; crossing the panel interior is not tested here.
                                    var found = CancidatePanelGeometry.GetIntersectionWithExternalEdge(ContourToCheck);
                                    if (found.Count > 0)
                                    {
                                        // This one should be moved into the supported list!
                                        SupportedBars.Add(UnsupportedBars[i]);
                                        // Remove from the unsupported list
                                        UnsupportedBars.RemoveAt(i);
                                        i--;

                                        // Change operating mode
                                        bWork = true;
                                        break;
                                    }
                                }
                            }
                        }

                        for (int i = 0; i < UnsupportedFaces.Count(); i++)
                        {
                            // The mirror of the previous sweep: an unsupported face becomes
                            // supported when a supported bar touches its external edge.
                            var CancidatePanelGeometry = GetPanelGeometry(model.Data.PanelsById[UnsupportedFaces[i].panel], model.Data);

                            // Parse all other bars
                            var IntersectedBars = model.Data.GetElementsIntersectBox<Schema.Bar>(model.Data.PanelsById[UnsupportedFaces[i].panel].GetBox3D(model.Data));
                            // Parse all supported bars
                            foreach (var Bar in IntersectedBars)
                            {
                                if (SupportedBars.Contains(Bar.Id))
                                {
                                    var ContourToCheck_T = Bar.GetAllNodesWithTessallation();
                                    var ContourToCheck = Geometry.GetDoubleArray(ContourToCheck_T.ToList(), model.Data);

                                    // The bar's chain is rebuilt for every candidate bar, because
                                    // each supported bar has its own contour.
                                    var found = CancidatePanelGeometry.GetIntersectionWithExternalEdge(ContourToCheck);

                                    if (found.Count > 0)
                                    {
                                        // This one should be moved into the supported list!
                                        SupportedFaces.Add(UnsupportedFaces[i]);
                                        // Remove from the unsupported list
                                        UnsupportedFaces.RemoveAt(i);
                                        i--;

                                        // Change operating mode
                                        bWork = true;
                                        break;
                                    }
                                }
                            }
                        }
                    }

                    // If the second phase supported everything, the method returns without
                    // reporting.
                    if ((UnsupportedBars.Count() == 0) && (UnsupportedFaces.Count() == 0))
                    {
                        FullySupported = true;
                        return;
                    }
                    else
                    {
                        // Time to prepared structured informaiton about the faluty elements and report it...
                        var E = new Dictionary<long, List<Element>>();

                        // Each node still labelled collects the unsupported bars that start at it
                        // and the faces whose first node it is. The group is keyed by the node's
                        // component label, so one warning covers each disconnected part.
                        for (int i = 0; i < NC; i++)
                        {
                            if (Colors[i] >= 0)
                            {
                                var OriginalNodeID = ri2[i];
                                List<Element> El = null;

                                // Bars
                                for (int j = 0; j < UnsupportedBars.Count; j++)
                                {
                                    // Only StartNode is compared, so a bar joins the group of the
                                    // component that holds its start node.
                                    if (model.Data.BarsById[UnsupportedBars[j]].StartNode == OriginalNodeID)
                                    {
                                        if (El == null)
                                        {
                                            if (!E.ContainsKey(Colors[i])) E.Add(Colors[i], new List<Element>());
                                            El = E[Colors[i]];  // Initialize the list
                                        }
                                        El.Add(model.Data.BarsById[UnsupportedBars[j]]);
                                        // Removing a collected bar stops it from being added again
                                        // for a later node, so each bar lands in at most one
                                        // group.
                                        UnsupportedBars.RemoveAt(j);
                                        j--;
                                    }
                                }
                                // Faces
                                for (int j = 0; j < UnsupportedFaces.Count; j++)
                                {
                                    // Faces are matched by the first node recorded during
                                    // classification, not by every node of the face.
                                    if (UnsupportedFaces[j].node == OriginalNodeID)
                                    {
                                        if (El == null)
                                        {
                                            if (!E.ContainsKey(Colors[i])) E.Add(Colors[i], new List<Element>());
                                            El = E[Colors[i]];  // Initialize the list
                                        }
                                        El.Add(model.Data.PanelsById[UnsupportedFaces[j].panel]);
                                        UnsupportedFaces.RemoveAt(j);
                                        j--;
                                    }
                                }                                
                            }
                        }

                        // One warning per component label, listing the bars and panels gathered
                        // for it.
                        for (int i = 0; i < E.Count; i++)
                        {
                            observer.Message(new ValidatorMessage(ValidatorMessage.Messages.UnsupportedPartOfStructure, Message.MessageType.Warning, E.ElementAt(i).Value));
                        }
                    }                    
                }
            }
            else
            {
                // Without point, line or area supports the structure cannot be held at all, so
                // this is an error rather than a warning.
                observer.Message(new ValidatorMessage(ValidatorMessage.Messages.UnsupportedStructure, Message.MessageType.Error));
            }

        }

        /// <summary>
        /// Only area loads whose HostId is not a panel id are examined, because hosted loads take
        /// their outline from the panel. The outline must hold three non-collinear points, found
        /// with the same angle test used for panel faces; otherwise the load is listed in one
        /// warning.
        /// </summary>
        private void CheckAreaLoadBoundary(Model model, IObserver observer)
        {
            SMXModel smx = model.Data;
            List<Element> ALWOutline = new List<Element>();
            foreach (Schema.Load l in smx.Loads)
            {
                if (l is Schema.AreaLoad)
                {
                    Schema.AreaLoad al = l as Schema.AreaLoad;
                    Schema.Panel hostPanel = null;
                    // A load whose HostId matches a panel skips the outline test entirely.
                    if (!smx.PanelsById.TryGetValue(l.HostId, out hostPanel))
                    {
                        // Converts every contour node id to coordinates through the model before
                        // the collinearity scan.
                        IEnumerable<Point3D> nodeCoordinates = al.Contour.GetNodesWithTessellation().Select(n => Geometry.GetCooridinates(n, smx));
                        List<Point3D> points = new List<Point3D>();
                        Vector3D normal = new Vector3D(0, 0, 1);
                        foreach (Point3D point in nodeCoordinates)
                        {
                            if (points.Count < 2)
                                points.Add(point);
                            else
                            {
                                Vector3D v1 = points[0] - points[1];
                                Vector3D v2 = point - points[1];
                                v1.Normalize();
                                v2.Normalize();
                                // Normalized vectors make this a sine-of-angle test. For example,
                                // points (0,0,0), (1,0,0) and (0,1,0) give a cross product of
                                // length 1, which passes.
                                if (Vector3D.CrossProduct(v1, v2).Length > Geometry.Eps)
                                {
                                    points.Add(point);
                                    normal = Vector3D.CrossProduct(v1, v2);
                                    normal.Normalize();
                                    break;
                                }
                            }
                        }
                        // An outline of all-collinear or too few points never reaches three, so
                        // the load is listed.
                        if (points.Count != 3)
                        {
                            ALWOutline.Add(l);
                        }
                    }
                }
            }

            // The message is sent through the _observer field rather than the observer parameter;
            // both come from the same Validator when RunValidation calls this method.
            if (ALWOutline.Count > 0)
                _observer.Message(new ValidatorMessage(ValidatorMessage.Messages.IncorrectAreaLoadBoundary, Message.MessageType.Warning, ALWOutline));
        }
        
        /// <summary>
        /// Returns the cached geometry for a panel id, building and storing it on first request.
        /// The first call only creates the dictionary and falls through to the build, so every
        /// panel is built exactly once.
        /// </summary>
        private PanelGeometry GetPanelGeometry(Schema.Panel panel, SMXModel smx)
        {
            if (_Panels == null)
            {
	            _Panels = new Dictionary<long, PanelGeometry>();
            }
            else if (_Panels.ContainsKey(panel.Id))
            {
	            return _Panels[panel.Id];
            }

            // PanelGeometry is built from the panel and model as they are at first use; later
            // edits to the panel are not picked up.
            var pg = new PanelGeometry(panel, smx);
            _Panels.Add(panel.Id, pg);
            return pg;
        }

	    /// <summary>
	    /// Identifies one face of a panel together with the first node of that face. Ordering
	    /// compares the panel first and then the face index, and ignores the node.
	    /// </summary>
	    private class FaceInfo : IComparable<FaceInfo>
	    {
		    public FaceInfo()
		    {
			    panel = -1;
			    face = -1;
			    node = -1;
		    }

		    /// <summary>
		    /// Builds a lookup key where only the panel id matters, as in the SupportedFaces
		    /// panel-id searches; face and node are left at -1.
		    /// </summary>
		    public FaceInfo(long _panel)
		    {
			    panel = _panel;
			    node = -1;
			    face = -1;
		    }

		    public FaceInfo(long _panel, long _node)
		    {
			    panel = _panel;
			    node = _node;
			    face = -1;
		    }

		    /// <summary>
		    /// The form used when classifying faces, carrying the face index and the node used for
		    /// grouping.
		    /// </summary>
		    public FaceInfo(long _panel, int _face, long _node)
		    {
			    panel = _panel;
			    face = _face;
			    node = _node;
		    }

		    public FaceInfo(FaceInfo f)
		    {
			    panel = f.panel;
			    face = f.face;
			    node = f.node;
		    }

		    /// <summary>
		    /// All three fields are public and mutable; -1 marks an unset value in each.
		    /// </summary>
		    public long panel;
		    public int face;
		    public long node;

		    /// <summary>
		    /// The panel id decides first, then the face index. For example, (3,1) &lt; (3,2) and
		    /// (2,9) &lt; (3,0).
		    /// </summary>
		    public static bool operator < (FaceInfo fi1, FaceInfo fi2)
		    {
			    if (fi1.panel == fi2.panel)
				    return fi1.face < fi2.face;

			    return fi1.panel < fi2.panel;
		    }

		    public static bool operator > (FaceInfo fi1, FaceInfo fi2)
		    {
			    return fi2 < fi1;
		    }

		    /// <summary>
		    /// Returns 0 when the panel and face are equal, even if the nodes differ, so sorting
		    /// treats such entries as equal.
		    /// </summary>
		    public int CompareTo(FaceInfo other)
		    {
			    if (this < other) return -1;
			    if (other < this) return 1;
			    return 0;
		    }
	    }
    }
}
