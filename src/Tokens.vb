''' <summary>
''' Keeps a two-way registry between token names and unsigned integer ids, and turns lookups in
''' either direction into MstsToken objects. Initialise empties the registry and then calls Add once
''' per name in a fixed order. Add hands out ids from a running counter, so a token's id comes from
''' its place in that list unless an explicit id is given, and an explicit id also moves the
''' counter. GetTokenByName resolves a name exactly or ignoring case and reports id 0 when nothing
''' matches. GetTokenById falls back to the id's decimal text when the id is unknown. Add turns a
''' zero id into the next counter value, so under normal counting 0 only ever means "not found".
''' </summary>
Public Class Tokens

    ''' <summary>
    ''' Forward map from name to id. It uses the default string comparer, so keys are
    ''' case-sensitive: "shape" and "Shape" would be separate entries. Exact-case lookups in
    ''' GetTokenByName are answered from this map directly, and any other spelling needs the slower
    ''' scan over all keys.
    ''' </summary>
    Private fIdsByName As Dictionary(Of String, UInteger)
    ''' <summary>
    ''' Reverse map of fIdsByName. Add and Clear keep the two maps in step, so each stored id maps
    ''' back to exactly one name.
    ''' </summary>
    Private fNamesById As Dictionary(Of UInteger, String)

    ''' <summary>
    ''' Last id stored by Add, whether it was automatic or explicit; the next automatic id is this
    ''' value plus one. It starts at 0, so the first automatic id is 1. An explicit id can move it
    ''' forward or backward.
    ''' </summary>
    Private fLastId As UInteger = 0

    ''' <summary>
    ''' Starts both maps empty with the counter at 0. Until Initialise or Add is called, name
    ''' lookups return "?" with id 0 and id lookups return the id's decimal text.
    ''' </summary>
    Public Sub New()
        ' Both maps are created only here and never replaced, so Clear empties them in place
        ' instead of allocating new ones.
        fIdsByName = New Dictionary(Of String, UInteger)
        fNamesById = New Dictionary(Of UInteger, String)
    End Sub

    ''' <summary>Clears token list</summary>
    Public Sub Clear()

        ' Both maps are cleared together so that name and id lookups always agree, and automatic
        ' ids start again from 1.
        fIdsByName.Clear()
        fNamesById.Clear()
        fLastId = 0
    End Sub

    ''' <summary>
    ''' Registers a name under an id in both maps. Passing 0 or leaving the id out means "one above
    ''' the last id stored". For example, once Initialise has given "shape_header" &amp;H46, the
    ''' next Add without an id would give &amp;H47. Dictionary.Add throws ArgumentException when the
    ''' name is already present, so a duplicate name fails instead of overwriting. A name that
    ''' differs only in case is accepted as a new key.
    ''' </summary>
    Public Sub Add(ByVal name As String, Optional ByVal id As UInteger = 0)
        ' Zero doubles as "no id given", so 0 itself can never be registered as an explicit id;
        ' Add("x", 0) behaves exactly like Add("x").
        If id = 0 Then
            ' This is UInteger arithmetic. With VB's default overflow checking it throws
            ' OverflowException once the counter has reached &HFFFFFFFF. For any smaller counter
            ' the result is at least 1, so an automatic id is never 0.
            id = fLastId + 1
        End If
        ' The name map is written first. If the name is a duplicate, the call throws here before
        ' the id map or the counter is touched, and the registry is left unchanged.
        fIdsByName.Add(name, id)
        ' The reverse map is keyed by id, so two names cannot share an id. A second Add that
        ' reuses a stored id throws ArgumentException from this call.
        fNamesById.Add(id, name)
        ' The counter follows whatever id was just stored. That is how Initialise's explicit ids
        ' (&H47, &H40003, &H4004B, &HFFFFFEFF) become the base for the names listed after them. An
        ' explicit id lower than the current counter moves it back, so later automatic ids can
        ' reach ids already in use and throw.
        fLastId = id
    End Sub

    ''' <summary>
    ''' Resolves a name to a token carrying the registered spelling and its id, and passes tag
    ''' through. A name that matches exactly or ignoring case returns the registered spelling: after
    ''' Initialise, "SHAPE" gives "shape" with id &amp;H47. Any other name gives "?" with id 0.
    ''' Names that start with "_" are handled differently: the token is the caller's text in
    ''' lowercase, while the id is still whatever was found.
    ''' </summary>
    Public Function GetTokenByName(ByVal name As String, Optional ByVal tag As String = "") As MstsToken
        ' 0 is the "not found" id. Add does not store 0 under normal counting, so it cannot be
        ' mistaken for a real entry.
        Dim id As UInteger = 0
        ' "?" marks "no match yet" for the checks below. A caller passing "?" itself, when it is
        ' not registered, also ends up with "?" and id 0.
        Dim token As String = "?"
        ' Fast path: an exact, case-sensitive hash lookup. A Nothing name makes ContainsKey throw
        ' ArgumentNullException, so callers must pass a string. An empty string is simply not
        ' found unless it was registered.
        If fIdsByName.ContainsKey(name) Then
            token = name
        Else
            ' Fallback: compare every registered key with the input, lowercasing both sides, and
            ' stop at the first hit. Each miss on the fast path costs a pass over all keys, which
            ' is over a thousand after Initialise. If two keys differ only in case, whichever the
            ' dictionary enumerates first wins.
            For Each tok As String In fIdsByName.Keys
                If LCase(tok) = LCase(name) Then
                    ' The token takes the registered spelling rather than the caller's, so the
                    ' result always uses the stored case. For example, "wagonshape" comes back as
                    ' "WagonShape".
                    token = tok
                    Exit For
                End If
            Next
        End If
        ' The id is read through the matched key rather than the input name, because on the
        ' case-insensitive path the input itself is not a key.
        If token <> "?" Then
            id = fIdsByName(token)
        End If

        ' An underscore prefix overrides the spelling chosen above: the token becomes the input in
        ' lowercase, even if nothing matched. For example, an unregistered "_Foo" returns "_foo"
        ' with id 0. The "?" check below cannot reset it, because the token no longer equals "?".
        If Left(name, 1) = "_" Then
            token = LCase(name)
        End If

        ' Only a name that matched no key reaches this with "?", and in that case id was never
        ' set, so the returned token keeps the rule that an unknown name has id 0.
        If token = "?" Then
            id = 0
        End If

        ' No offset or length is given here, unlike GetTokenById, which forwards both to the
        ' constructor.
        Return New MstsToken(token, tag, id)
    End Function

    ''' <summary>
    ''' Resolves an id back to its registered name and passes offset, len and tag unchanged to the
    ''' MstsToken constructor. An id with no entry does not fail; the token text becomes the id's
    ''' decimal digits instead. So id 0, which Add does not store, yields "0", and after Initialise
    ''' the unassigned ids between FR4 and Tr_Worldfile yield their digits too.
    ''' </summary>
    Public Function GetTokenById(ByVal id As UInteger, ByVal offset As Long, ByVal len As UInteger, Optional ByVal tag As String = "") As MstsToken
        ' The "?" start value is always replaced, either by the lookup or by the fallback in the
        ' handler.
        Dim token As String = "?"
        Try
            ' The dictionary indexer throws KeyNotFoundException for an id that is not stored. The
            ' handler turns that into the fallback text, so a lookup of an unknown id does not
            ' abort the caller.
            token = fNamesById(id)
        Catch ex As Exception
            ' Decimal text instead of a shared marker, so each unknown id produces its own
            ' distinct token text.
            token = id.ToString
        End Try
        Return New MstsToken(token, tag, id, offset, len)
    End Function

#Region " Token List Initialisation "

    ''' <summary>Initialise standard tokens</summary>
    Public Sub Initialise()

        ' Clear runs first so that Initialise can be repeated. Without it, every Add below would
        ' find its name already present and throw. Clearing also restarts the counter, so the
        ' first token again gets id 1.
        Clear()

        ' Built in tokens
        Add("comment", 0)
        Add("point", 0)
        Add("vector", 0)
        Add("quat", 0)

        Add("normals", 0)
        Add("normal_idxs", 0)
        Add("points", 0)
        Add("uv_point", 0)

        Add("uv_points", 0)
        Add("colour", 0)
        Add("colours", 0)
        Add("packed_colour", 0)

        Add("image", 0)
        Add("images", 0)
        Add("texture", 0)
        Add("textures", 0)

        Add("light_material", 0)
        Add("light_materials", 0)

        ' From here the id argument is left out, which has the same effect as the explicit 0
        ' above, so numbering carries on unbroken: "linear_key" gets 19.
        Add("linear_key")
        Add("tcb_key")
        Add("linear_pos")
        Add("tcb_pos")
        Add("slerp_rot")
        Add("tcb_rot")

        ' Animation tokens
        Add("controllers")
        Add("anim_node")
        Add("anim_nodes")
        Add("animation")
        Add("animations")
        Add("anim")

        'shape tokens
        Add("lod_controls")
        Add("lod_control")
        Add("distance_levels_header")
        Add("distance_level_header")
        Add("dlevel_selection")
        Add("distance_levels")
        Add("distance_level")
        Add("sub_objects")
        Add("sub_object")
        Add("sub_object_header")
        Add("geometry_info")
        Add("geometry_nodes")
        Add("geometry_node")
        Add("geometry_node_map")
        Add("cullable_prims")

        Add("vtx_state")
        Add("vtx_states")
        Add("vertex")
        Add("vertex_uvs")
        Add("vertices")
        Add("vertex_set")
        Add("vertex_sets")
        Add("primitives")
        Add("prim_state")
        Add("prim_states")
        Add("prim_state_idx")
        Add("indexed_point_list")
        Add("point_list")
        Add("indexed_line_list")
        Add("indexed_trilist")
        Add("tex_idxs")
        Add("tri")
        Add("vertex_idxs")

        Add("flags")

        Add("matrix")
        Add("matrices")
        Add("hierarchy")

        Add("volumes")
        Add("vol_sphere")

        ' "shape_header" is the 70th token and so receives &H46 automatically. That leaves no
        ' slack before the explicit id on the next line.
        Add("shape_header")
        ' The explicit &H47 equals the id the counter would give anyway (one above shape_header's
        ' &H46), so it pins "shape" in place rather than jumping. Adding a token anywhere above
        ' this line pushes shape_header onto &H47, and this Add then throws ArgumentException on
        ' the id map. Removing one instead leaves &H46 unused.
        Add("shape", &H47)

        ' Numbering continues from the pinned value, so "shader_names" gets &H48.
        Add("shader_names")
        Add("shader_name")
        Add("texture_filter_names")
        Add("texture_filter_name")
        Add("sort_vectors")
        Add("uvop_arg_sets")
        Add("uvop_arg_set")
        Add("light_model_cfgs")
        Add("light_model_cfg")
        Add("uv_ops")
        Add("uvop_copy")
        Add("uv_op_share")
        Add("uv_op_copy")
        Add("uv_op_uniformscale")
        Add("uv_op_user_uninformscale")
        Add("uv_op_nonuniformscale")
        Add("uv_op_user_nonuninformscale")
        Add("uv_op_transform")
        Add("uv_op_user_transform")
        Add("uv_op_reflectxy")
        Add("uv_op_reflectmap")
        Add("uv_op_reflectmapfull")
        Add("uv_op_spheremap")
        Add("uv_op_spheremapfull")
        Add("uv_op_specularmap")
        Add("uv_op_embossbump")
        Add("user_uv_args")
        Add("io_dev")
        Add("io_map")
        Add("sguid")
        Add("dlev_cfg_table")
        Add("dlev_cfg")
        Add("subobject_shaders")
        Add("subobject_light_cfgs")
        Add("shape_named_data")
        Add("shape_named_data_header")
        Add("shape_named_geometry")
        Add("shape_geom_ref")
        Add("material_palette")
        Add("blend_config")
        Add("blend_config_header")
        Add("filtermode_cfgs")
        Add("filter_mode_cfg")
        Add("blend_mode_cfgs")
        Add("blend_mode_cfg")
        Add("texture_stage_progs")
        Add("texture_stage_prog")
        Add("blend_mode_cfg_refs")
        Add("shader_cfgs")
        Add("shader_cfg")
        Add("texture_slots")
        Add("texture_slot")
        Add("named_filter_modes")
        Add("named_filter_mode")
        Add("filtermode_cfg_refs")
        Add("filtermode_cfg_ref")
        Add("named_shaders")
        Add("named_shader")
        Add("shader_cfg_refs")
        Add("shader_cfg_ref")

        Add("terrain_desc")
        Add("terrain_desc_flags")
        Add("terrain_desc_size")
        Add("terrain_desc_tiles")

        'Terrain
        Add("terrain")
        Add("terrain_errthreshold_scale")
        Add("terrain_alwaysselect_maxdist")
        Add("terrain_samples")
        Add("terrain_nsamples")
        Add("terrain_sample_rotation")
        Add("terrain_sample_floor")
        Add("terrain_sample_scale")
        Add("terrain_sample_size")
        Add("terrain_sample_fbuffer")
        Add("terrain_sample_ybuffer")
        Add("terrain_sample_ebuffer")
        Add("terrain_sample_nbuffer")
        Add("terrain_sample_cbuffer")
        Add("terrain_sample_dbuffer")
        Add("terrain_shaders")
        Add("terrain_shader")
        Add("terrain_texslots")
        Add("terrain_texslot")
        Add("terrain_uvcalcs")
        Add("terrain_uvcalc")
        Add("terrain_patches")
        Add("terrain_patchsets")
        Add("terrain_patchset")
        Add("terrain_patchset_distance")
        Add("terrain_patchset_npatches")
        Add("terrain_patchset_fbuffer")
        Add("terrain_patchset_patches")
        Add("terrain_patchset_patch")
        Add("terrain_transfers")
        Add("terrain_transfer")
        Add("terrain_shapes")
        Add("terrain_shape")

        Add("world")
        Add("world_shader")

        Add("world_anim_shader")
        Add("world_anim_shader_framelen")
        Add("world_anim_shader_frames")
        Add("world_anim_shader_frame")
        Add("world_anim_shader_frame_uvtiles")
        Add("world_anim_shader_frame_uvscroll")
        Add("world_anim_shader_frame_uvstamp")

        Add("world_fog_distance")
        Add("world_fog_day_colour")
        Add("world_fog_night_colour")
        Add("world_sky")
        Add("world_sky_layers")
        Add("world_sky_nlayers_behind_satellites")
        Add("world_sky_layer")
        Add("world_sky_layer_fadein")
        Add("world_sky_layer_fadeout")
        Add("world_sky_layer_top")
        Add("world_sky_layer_top_nfaces")
        Add("world_sky_layer_top_radius")
        Add("world_sky_layer_top_height")
        Add("world_sky_layer_edge")
        Add("world_sky_layer_edge_steps")
        Add("world_sky_layer_edge_step_height")
        Add("world_sky_layer_edge_step_radius")
        Add("world_sky_horizon")
        Add("world_sky_satellites")
        Add("world_sky_satellite")
        Add("world_sky_satellite_low_scale")
        Add("world_sky_satellite_high_scale")
        Add("world_sky_satellite_rise_time")
        Add("world_sky_satellite_dir_rise_colour")
        Add("world_sky_satellite_dir_high_colour")
        Add("world_sky_satellite_dir_set_colour")
        Add("world_sky_satellite_amb_rise_colour")
        Add("world_sky_satellite_amb_high_colour")
        Add("world_sky_satellite_amb_set_colour")
        Add("world_sky_satellite_rise_position")
        Add("world_sky_satellite_set_time")
        Add("world_sky_satellite_fade_time")
        Add("world_sky_satellite_light")
        Add("world_sky_satellite_fog")
        Add("world_water")
        Add("world_water_wave_height")
        Add("world_water_wave_speed")
        Add("world_water_layers")
        Add("world_water_layer")
        Add("world_water_layer_height")
        Add("world_water_layer_sky_reflection")
        Add("world_precipitation")
        Add("world_precipitation_type")
        Add("world_precipitation_type_rain")
        Add("world_precipitation_type_snow")
        Add("world_precipitation_density")
        Add("world_precipitation_radius")
        Add("world_precipitation_speed")
        Add("world_precipitation_near_z_bias")
        Add("world_precipitation_volume_radius")
        Add("world_precipitation_volume_rel_height")
        Add("world_wind")
        Add("world_wind_layers")
        Add("world_wind_layer")
        Add("world_wind_layer_maxheight")
        Add("world_wind_layer_direction")
        Add("world_wind_layer_speed")
        Add("world_wind_layer_turbulencep")
        Add("world_sky_lensflares")
        Add("world_sky_lensflare")
        Add("world_simple_shaders")
        Add("world_simple_shader")
        Add("world_sky_lens_beads")
        Add("world_sky_lens_bead")
        Add("world_glares")
        Add("world_glare")
        Add("world_blit3duvs")
        Add("max_data")
        Add("max_dlev_data")
        Add("max_smoothing_data")
        Add("max_sort_priorities")
        Add("uv_op_diffusemap")
        Add("world_fog_start_distance")

        Add("terrain_water_height_offset")
        Add("distance_level_info")
        Add("level_of_detail")
        Add("texaddr")
        Add("texture_material")
        Add("texture_materials")
        Add("packed_colours")
        Add("volume_info")
        Add("geom")
        Add("material")
        Add("materials")
        Add("anim_children")
        Add("corner")
        Add("corners")
        Add("u_tri")
        Add("u_quad")
        Add("quad")
        Add("u_strip")
        Add("strip")
        Add("u_fan")
        Add("fan")
        Add("u_trilist")
        Add("node")
        Add("node_children")
        Add("nodes")
        Add("terrain_samples_rotation")

        Add("terrain_npatches")
        Add("terrain_patch_fbuffer")
        Add("terrain_patch_map")
        Add("terrain_npatchsets")
        Add("terrain_sample_asbuffer")
        ' Every name from shader_names down to here, plus Worlddb, is numbered from the &H47 base.
        ' Inserting or removing a line in this run shifts only the names down to Worlddb, because
        ' the explicit id on Static resets the counter.
        Add("terrain_sample_usbuffer")

        '--Added for 'wdb' file
        Add("Worlddb")
        ' The explicit &H40003 moves the counter far above every id given so far, so "Static" and
        ' the names after it form a separate high range. The names listed above keep their ids
        ' from 1 upward as long as they stay below &H40003.
        Add("Static", &H40003)

        ' Numbered from the new base, so "PathObj" receives &H40004 and the following names
        ' continue upward one by one.
        Add("PathObj")
        Add("TrackObj")
        Add("Dyntrack")
        Add("Collection")
        Add("Forest")
        Add("Telepole")
        Add("Simple")

        Add("CollideObject")
        Add("PhysicsObject")
        Add("Wagon")
        Add("Engine")
        Add("Train")
        Add("Itemmark")
        Add("Signal")
        Add("Brick")

        Add("Propsheet_Manager")
        Add("TrGUI_GUI_Manager")
        Add("TrGUI_Screen")
        Add("TrGUI_Maingui")
        Add("TrGUI_Activitygui")
        Add("TrGUI_Toolkitgui")
        Add("TrGUI_Editgui")
        Add("TrGUI_Enginegui")
        Add("TrGUI_Schoolgui")
        Add("TrGUI_Loadgui")
        Add("TrGUI_Onlookergui")
        Add("TrGUI_Optiongui")
        Add("TrGUI_CabViewEditor")
        Add("TrGUI_Debriefgui")
        Add("TrGUI_DebriefDetailsgui")
        Add("TrGUI_Routegui")
        Add("TrGUI_Region")
        Add("TrGUI_Button")
        Add("TrGUI_OnOff")
        Add("TrGUI_State3")
        Add("TrGUI_GUI_Icon")
        Add("TrGUI_Graphic")
        Add("TrGUI_Bitmap")
        Add("TrGUI_Cursor")
        Add("TrGUI_Popup")
        Add("TrGUI_Editbox")
        Add("TrGUI_Listbox")
        Add("TrGUI_LBoxItem")
        Add("TrGUI_GUIGroup")
        Add("TrGUI_TextArea")
        Add("TrGUI_Slider")
        Add("TrGUI_ComboButton")
        Add("TrGUI_CabControl")
        Add("TrGUI_Overlay")
        Add("TrGUI_GuiAnim")
        Add("TrGUI_CabViewScreen")
        Add("TrGUI_Notebook")

        Add("Gantry")
        Add("CarSpawner")
        Add("SignalGantry")
        Add("Pickup")
        Add("Platform")
        Add("Siding")
        Add("LevelCr")
        Add("Transfer")
        Add("Speedpost")
        Add("Hazard")
        Add("SMSBase")
        Add("Soundsource")
        Add("Soundregion")

        Add("ControlPoint")

        ' FR2, FR3 and FR4 take &H40046 to &H40048. These are the last automatic ids before the
        ' explicit value on Tr_Worldfile.
        Add("FR2")
        Add("FR3")
        Add("FR4")

        ' &H4004B is two above what the counter would give (FR4 ends at &H40048), so &H40049 and
        ' &H4004A get no name and GetTokenById returns their decimal text. Up to two names can be
        ' added between Static and this line without touching this id. A third would take &H4004B
        ' first and make this Add throw.
        Add("Tr_Worldfile", &H4004B)
        ' The counter follows the explicit value, so "Tr_Watermark" gets &H4004C.
        Add("Tr_Watermark")
        Add("Tr_DataFile")
        Add("Tr_ConfigFile")
        Add("Tr_GantryFile")
        Add("Tr_SignalFile")
        Add("Tr_PlayerFile")
        Add("Tr_CabViewFile")
        Add("Tr_RouteFile")
        Add("Tr_Activity_File")
        Add("Tr_Activity_Header")
        Add("Tr_SyncCode")
        Add("Tr_SMS")
        Add("Tr_Worldsoundfile")

        Add("TrainCfgs")
        Add("TrainCfg")

        Add("Graphic")
        Add("Default")
        Add("CameraConfigFile")
        Add("Lights")
        Add("FileName")
        Add("FileNames")
        Add("Position")
        Add("Direction")
        Add("MaxVisDistance")
        Add("Quality")

        Add("StaticDetailLevel")
        Add("StoreMatrix")
        Add("AnimShape")
        Add("StaticFlags")
        Add("CollideFlags")
        Add("CollideFunction")
        Add("Sound")
        Add("UiD")

        Add("TrackSections")
        Add("TrackSection")

        Add("TrackShapes")
        Add("TrackShape")
        Add("TunnelShape")
        Add("RoadShape")
        Add("CrossoverShape")
        Add("ManualJunctionShape")
        Add("SectionSize")
        Add("SectionFlags")
        Add("SectionIdx")
        Add("SectionCurve")
        Add("SectionSkew")
        Add("XoverPts")
        Add("XoverPt")
        Add("JNodePosn")

        Add("TrackNodes")
        Add("TrackNode")
        Add("TrPins")
        Add("TrPin")

        ' TrackNode Subblocks
        Add("TrVectorNode")
        Add("TrJunctionNode")
        Add("TrSignalNode")
        Add("TrLevelCrossingNode")
        Add("TrTrackCrossingNode")
        Add("TrEndNode")

        Add("TrSignalDirection")
        Add("TrEndLinkFile")

        ' TrJunctionNode Subblock
        Add("TrVectorSections")

        ' TrLevelCrossingNode Subblock
        Add("TrWorldPosition")

        'TrSignalNode Subblock
        Add("TrSignal")
        Add("TrSignalType")
        Add("TrSignalDirs")
        Add("TrSignalDir")
        Add("TrSignalRDir")
        Add("TrStateSig")
        Add("SignalFlags")
        Add("SignalGroups")
        Add("SignalGroup")
        Add("SignalGroupEntries")

        ' SignalConfigFile Tokens
        ' Signal config parameters
        Add("LightsTab")
        Add("LightsTabEntry")
        Add("LightTextures")
        Add("LightTex")
        Add("SignalLightTex")
        Add("SignalTypes")
        Add("SignalType")
        Add("SignalFnType")
        Add("SignalSubObjs")
        Add("SignalSubObj")
        Add("SignalShapes")
        Add("SignalShape")
        Add("SignalDirLights")
        Add("SignalDirLight")
        Add("SignalLights")
        Add("SignalLight")
        Add("SignalDrawStates")
        Add("SignalDrawState")
        Add("SignalAspects")
        Add("SignalAspect")
        Add("DrawLights")
        Add("DrawLight")
        Add("SemaphoreInfo")
        Add("SemaphorePos")
        Add("DirLights")
        Add("DirShape")
        Add("SignalDirDisplay")
        Add("SignalNumClearAhead")
        Add("SigSubType")
        Add("SigSubSType")
        Add("SigSubUnitSeq")
        Add("SigFlashDuration")
        Add("SigSubJnLinkIf")

        ' Signal script parameters
        Add("ScriptFiles")
        Add("ScriptFile")
        Add("SpeedMPH")
        Add("SpeedKPH")
        Add("SignalUnits")
        Add("SignalUnit")
        Add("Class")
        Add("Align")
        Add("Depth")
        Add("TdFile")
        Add("Root")

        ' TrVectorSection SubBlock
        Add("Elevation")
        Add("TunnelEntrance")
        Add("PointList")

        ' TrSignalDir, TrSignalRDir Subblock.
        Add("Velocity")

        ' TrStateSigHead Subblock
        ' NOT SURE WHERE TO PUT THIS AS IT IS STORED AS THE LAST ENTRY img.sig.fixed
        '  as a byte, then followed by the remaining TrSignal Block entries
        Add("NumSpeedLimit")
        Add("SpeedLimit")
        'Add the speed variable to track objects used by the AI
        Add("Speed")

        ' Wagon instantised data
        Add("Population")
        Add("Area")
        Add("Deployment")
        Add("ScaleRange")
        Add("StartPosition")
        Add("EndPosition")
        Add("StartType")
        Add("EndType")

        ' EngineConfigFile Tokens
        'General Var 2
        Add("Wire")
        Add("Steam")
        Add("Diesel")
        Add("Electric")

        'Engine start position keys
        Add("SafetyValvePressureDifference")

        'Keep for the moment, former 'pre-game v14 style' stuff, but
        'get rid of a bunch of stuff that the consist editor and game no longer use
        Add("Regulator")
        Add("Cutoff")

        'Brake stuff
        Add("Brake_Engine")
        Add("Brake_Train")
        Add("Brake_Hand")
        Add("Brake_Dynamic")

        Add("Blower")
        Add("HeatingTap")
        Add("DampersFront")
        Add("DampersBack")
        Add("Firedoor")
        Add("Injector1Steam")
        Add("Injector1Water")
        Add("Injector2Steam")
        Add("Injector2Water")
        Add("Sanding")
        Add("Whistle")
        Add("Throttle")
        Add("DirControl")
        Add("AWS")
        Add("Horn")
        Add("Vigilance")
        Add("EngineStart")
        Add("EngineStop")
        Add("OverloadReset")
        Add("PantographToggle1")
        Add("PantographToggle2")
        Add("CylinderCocks")
        Add("WaterScoop")
        Add("Mirrors")
        Add("Wipers")
        Add("Headlights")
        Add("Taillights")
        Add("Shovel")
        Add("SmallEjectorOrCompressor")

        Add("Simple_Control")
        Add("Combined_Control")
        Add("EmergencyStopResetToggle")
        Add("EmergencyStopToggle")
        Add("BellToggle")
        Add("Gear")
        Add("HighLowAcceleration")
        'Dynamic Brake
        Add("EngineBrakingButton")
        Add("BailOffButton")
        Add("NumNotches")
        Add("Notch")
        'general 3
        Add("MaxInHiAcceleration")
        Add("MaxInLowAcceleration")
        Add("MaxSandingTime")
        Add("DoesHornTriggerBell")
        Add("Dummy")
        Add("DieselEngineType")
        Add("GearBoxNumberOfGears")
        Add("GearBoxDirectDriveGear")
        Add("GearBoxMaxSpeedForGears")
        Add("GearBoxMaxTractiveForceForGears")
        Add("GearBoxOverspeedPercentageForFailure")
        Add("GearBoxBackLoadForce")

        'DriveShaft
        Add("GearBoxCoastingForce")
        Add("GearBoxUpGearProportion")
        Add("GearBoxDownGearProportion")
        Add("GearBoxOperation")
        Add("GearBoxEngineBraking")
        Add("MaxWheelAcceleration")

        'Cab View Configuration Data
        Add("StartDirection")
        Add("EndDirection")

        Add("ViewDbSphere")
        Add("Radius")
        Add("NoDirLight")
        Add("Shadow")
        Add("VDbId")
        Add("VDbIdCount")

        Add("AverageObjectPositionY")
        Add("TorsionModule")
        Add("Centre")
        Add("Angle")
        Add("Type")
        Add("None")
        Add("Stiffness")
        Add("Damping")
        Add("rMin")
        Add("rMax")
        Add("MaxTilt")
        Add("InertiaTensor")
        Add("Box")
        Add("Matrix3x3")
        Add("Size")
        Add("CentreOfGravity")
        Add("Mass")
        Add("Spring")
        Add("Coupling")
        Add("Hydraulic")
        Add("Automatic")
        Add("Chain")
        Add("Bar")
        Add("CouplingHasRigidConnection")
        Add("CouplingUniqueType")
        Add("Buffers")

        'Train Coupling Data
        Add("Bogie")

        'Wagon types
        Add("Freight")
        Add("Carriage")
        Add("Draisine")
        Add("Tender")
        Add("WagonShape")
        Add("WheelRadius")
        Add("Wagons")

        'General tokens
        Add("MaxCurrent")
        Add("MaxPower")
        Add("MaxForce")
        Add("MaxContinuousForce")
        Add("r0")

        'MSTS specific tokens
        Add("DerailRailHeight")
        Add("DerailBufferForce")
        Add("DerailRailForce")

        'Non-Standard tokens, (or TSF 'instantised' versions of MSTS tokens)
        'General
        'These are not used by ORTS
        Add("BoilerVolume")
        Add("BoilerResponsiveness")
        Add("BoilerEffectivity")     'Not in QJ tsf
        Add("CoalBurnage")      'Not in QJ tsf
        Add("MaxBoilerOutput")  'Not in QJ tsf
        Add("CylinderVolume")
        Add("CylinderEffectivity")
        'These are only used by 'TSF Instantised' Versions(?)

        ' most of these work out into the first two sets of 'xxxOnOff' tokens
        ' which are separated by a sensible value
        Add("InjectorSizes")
        Add("InjectorTypes")

        Add("Injector1FeedRateMultiplierExhaust")
        Add("Injector1FeedRateMultiplierLive")
        Add("Injector2FeedRateMultiplierExhaust")
        Add("Injector2FeedRateMultiplierLive")

        Add("Injector1WaterValveVariance")
        Add("Injector2WaterValveVariance")

        Add("ExhaustLimit")
        Add("BlastExponent")
        Add("MaxBoilerPressure")

        ' MSTS Specific tokens
        Add("MaxFireMass")
        Add("MaxWaterMass")
        Add("SafetyValvesSteamUsage")
        Add("CylinderStroke")
        Add("CylinderDiameter")
        Add("NumCylinders")
        Add("NumDampers")
        Add("PrimingEffect")
        Add("PrimingFactor")
        Add("ShovelCoalMass")
        Add("SmokeCombustion")
        Add("NumWheels")
        Add("Relaxation")

        Add("MaxVelocity")
        Add("MaxSteamHeatingPressure")
        Add("IdealFireMass")
        Add("BasicSteamUsage")
        Add("BasicCoalUsage")
        Add("MaxTenderCoalMass")
        Add("MaxTenderWaterMass")
        Add("MaxOilPressure")
        Add("MaxTemperature")
        Add("InjectorLimits1")
        Add("InjectorLimits2")

        'Non-Standard tokens
        Add("CylinderCocksPowerEfficiency")
        Add("BoilerLength")
        Add("BoilerRadius")
        Add("DraftingEffect")
        Add("PantographRaiseTime")
        Add("Break")
        Add("Superheater")
        Add("BrakeVacuum")
        Add("CriticalBlowbackLevel")

        Add("Adheasion")
        Add("ExtraParameters")
        'Non-Standard, others
        Add("Friction")

        'Diesel Engine tokens, 19-Jan-03
        '   all are non-standard
        Add("MaxDieselLevel")
        Add("DieselUsedPerHourAtMaxPower")
        Add("DieselUsedPerHourAtIdle")

        Add("SteamSmokeUnitsPerPoundOfFuel")
        Add("SteamMaxSmokeUnitsReleaseRate")
        Add("SteamGaugeGlassHeight")
        Add("SteamMaxWaterHeightMultiple")
        Add("SteamMinPrimingLevel")
        Add("SteamPrimingPowerLossProportion")
        Add("SteamPrimingWaterUsageIncreaseProportion")
        Add("SteamPrimingInjectorsFailAtLevel")
        Add("SteamPrimingReductionWithCylinderCocksOpen")

        Add("DieselEngineMaxRPM")
        Add("DieselEngineIdleRPM")
        Add("DieselEngineStallRPM")
        Add("DieselEngineSpeedOfMaxTractiveEffort")
        Add("DieselEngineMaxRPMChangeRate")

        Add("DoesBrakeCutPower")
        Add("BrakeCutsPowerAtBrakeCylinderPressure")
        Add("DieselSmokeEffectMaxMagnitude")
        Add("DieselSmokeEffectInitialMagnitude")
        Add("DieselSmokeEffectInitialSmokeRate")
        Add("DieselSmokeEffectMaxSmokeRate")

        'Brake equipment tokens
        Add("BrakeEquipmentType")
        Add("BrakeSystemType")
        Add("MaxBrakeForce")
        Add("MaxHandbrakeForce")
        Add("NumberOfHandbrakeLeverSteps")

        'Vacuum Brakes tokens
        'the quick release values are for MSTS compatibilty
        Add("QuickReleaseTriggerRate")
        Add("QuickReleaseMagnification")
        'The quick application values are for MSTS compatibility
        Add("QuickApplicationTriggerRate")
        Add("QuickApplicationMagnification")
        'Emergency Brake Reservoir
        Add("EmergencyBrakeResMaxPressure")
        Add("EmergencyBrakeTriggerRate")

        'Graduated Air Brake Tokens
        'leak rates
        Add("TrainPipeLeakRate")
        Add("AuxilaryLeakRate")

        'Triple Valve ratio
        Add("TripleValveRatio")

        'release, apply and charging rates
        Add("MaxReleaseRate")
        Add("MaxApplicationRate")
        Add("MaxAuxilaryChargingRate")

        Add("EmergencyResCapacity")
        Add("EmergencyResChargingRate")
        Add("RetainingValveSlowReleaseRate")

        Add("BrakeCylinderPressureForMaxBrakeBrakeForce")

        'Non-Standard, used by 'Interior Passenger View'
        Add("EmergencyResVolumeMultiplier")

        'Brake 'control Functions'
        Add("BrakeDistributorFullServicePressure")
        Add("BrakeDistributorEmergencyApplicationPressure")
        Add("BrakeDistributorMaxAuxilaryResPressure")
        Add("BrakeDistributorEmergencyResPressure")

        Add("BrakeDistributorReleaseRate")
        Add("BrakeDistributorApplicationRate")
        Add("BrakeDistributorEmergencyApplicationRate")

        Add("BrakeDistributorTrainPipeAuxResPressureDifferenceForApplication")
        Add("BrakeDistributorTrainPipeControlRatio")
        Add("BrakeDistributorNormalFullReleasePressure")

        'Brake Cylinder
        Add("MaxBrakeCylinderPressure")

        'Main Reservoir
        Add("BrakeAirPressureGainInResForOnePoundFromPipe")

        'Aux Reservoir
        Add("BrakeAuxilaryResPressure")

        'Emerg Reservoir
        Add("BrakeEmergencyResPressure")

        'Air Brakes Stuff
        Add("AirBrakeMaxMainResPipePressure")

        'these are to be used with using the new ctypes for signalling
        Add("AirBrakesAirCompressorPowerRating")
        Add("AirBrakesMainMinResAirPressure")
        Add("AirBrakesMainMaxAirPressure")
        Add("AirBrakesMainResVolume")
        Add("AirBrakesAirCompressorWattage")
        Add("AirBrakesCompressorRestartPressure")
        Add("AirBrakesSteamUsageRate")
        Add("AirBrakesAirUsedPerPoundsOfBrakePipePressure")
        Add("AirBrakesHasLowPressureTest")
        Add("AirBrakesIsCompressorElectricOrMechanical")

        'vacuum Brakes tokens
        Add("VacuumBrakesExhauster1PowerRating")
        Add("VacuumBrakesExhauster2PowerRating")
        Add("VacuumBrakesExhausterIdlingPowerRating")
        Add("VacuumBrakesIsExhausterElectricOrMechanical")
        Add("VacuumBrakesExhauster1Wattage")
        Add("VacuumBrakesExhauster2Wattage")
        Add("VacuumBrakeBoilerPressureForZeroVacuum")
        Add("VacuumBrakesSmallEjectorPowerRating")
        Add("VacuumBrakesMinBoilerPressureMaxVacuum")
        Add("VacuumBrakesSmallEjectorUsageRate")
        Add("VacuumBrakesLargeEjectorUsageRate")

        'Vacuum pump parameters if present
        Add("VacuumBrakesHasVacuumPump")
        Add("VacuumBrakesVacuumPumpPower")
        Add("VacuumBrakesVacuumPumpResistance")

        'DynamicBrakes and Auto Brakes if present 
        Add("DynamicBrakesMinUsableSpeed")
        Add("DynamicBrakesMaximumEffectiveSpeed")
        Add("DynamicBrakesMaximumForce")
        Add("DynamicBrakesResistorCurrentLimit")
        Add("DynamicBrakesCutInSpeed")
        Add("DynamicBrakesMaxAirBrakePressure")
        Add("DynamicBrakesFadingSpeed")
        Add("DynamicBrakesDelayTimeBeforeEngaging")
        Add("DynamicBrakesMaximumSpeedForFadeOut")
        Add("DynamicBrakesEffectAtMaximumFadeOut")
        Add("DynamicBrakesHigherSpeedCurveExponent")
        Add("DynamicBrakesLowerSpeedCurveExponent")
        Add("DynamicBrakesNumberOfControllerNotches")
        Add("DynamicBrakeHasAutoBailOff")

        'Train Brake Controller
        Add("TrainBrakesControllerDirectControlExponent")
        Add("TrainBrakesControllerFullQuickReleaseStart")
        Add("TrainBrakesControllerGraduatedQuickReleaseStart")
        Add("TrainBrakesControllerReleaseStart")
        Add("TrainBrakesControllerReleaseLappedStart")
        Add("TrainBrakesControllerHoldLappedStart")
        Add("TrainBrakesControllerHoldStart")
        Add("TrainBrakesControllerEPApplyStart")
        Add("TrainBrakesControllerEPHoldStart")
        Add("TrainBrakesControllerRunningStart")
        Add("TrainBrakesControllerSelfLapStart")
        Add("TrainBrakesControllerGraduatedSelfLapStart")
        Add("TrainBrakesControllerGraduatedSelfLapLimitedStart")
        Add("TrainBrakesControllerGraduatedSelfLapLimitedHoldingStart")

        ' This engine-brake name sits inside the run of train-brake names, so its id lies between
        ' those of its two neighbours here. Moving it down to the engine-brake lines below would
        ' renumber every token in between.
        Add("EngineBrakesControllerGraduatedSelfLapLimitedHoldingStart")
        Add("TrainBrakesControllerGraduatedSelfLapLimitedKeepPsiStart")

        Add("TrainBrakesControllerNeutralhandleOffStart")
        Add("TrainBrakesControllerMinimalReductionStart")
        Add("TrainBrakesControllerApplyStart")
        Add("TrainBrakesControllerFullServiceStart")
        Add("TrainBrakesControllerSuppressionStart")
        Add("TrainBrakesControllerContinuousServiceStart")
        Add("TrainBrakesControllerEmergencyStart")

        'max application rate if its ever different from the max we've already used.
        Add("TrainBrakesControllerMaxApplicationRate")
        Add("TrainBrakesControllerMaxQuickReleaseRate")
        Add("TrainBrakesControllerMaxReleaseRate")
        Add("TrainBrakesControllerEmergencyApplicationRate")

        'this is the system pressure reading but without the regulator reducing pressure
        Add("TrainBrakesControllerMinSystemPressure")
        Add("TrainBrakesControllerMaxSystemPressure")

        Add("TrainBrakesControllerEmergencyBrakeTimePenalty")
        Add("TrainBrakesControllerMinPressureReduction")
        Add("TrainBrakesControllerFullServicePressureDrop")
        Add("TrainBrakesControllerMaxPressureDropInNormalApplication")
        Add("TrainBrakesControllerMinContinuousService")
        Add("TrainBrakesControllerMaxContinuousService")

        'Engine Brake Controller Values
        Add("EngineBrakesControllerDirectControlExponent")
        Add("EngineBrakesControllerFullQuickReleaseStart")
        Add("EngineBrakesControllerGraduatedQuickReleaseStart")
        Add("EngineBrakesControllerReleaseStart")

        Add("EngineBrakesControllerReleaseLappedStart")
        Add("EngineBrakesControllerHoldLappedStart")
        Add("EngineBrakesControllerHoldStart")
        Add("EngineBrakesControllerEPApplyStart")
        Add("EngineBrakesControllerEPHoldStart")
        Add("EngineBrakesControllerRunningStart")
        Add("EngineBrakesControllerSelfLapStart")
        Add("EngineBrakesControllerGraduatedSelfLapStart")
        Add("EngineBrakesControllerGraduatedSelfLapLimitedStart")
        Add("EngineBrakesControllerGraduatedSelfLapLimitedKeepPsiStart")
        Add("EngineBrakesControllerNeutralHandleOffStart")
        Add("EngineBrakesControllerMinimalReductionStart")
        Add("EngineBrakesControllerApplyStart")
        Add("EngineBrakesControllerFullServiceStart")
        Add("EngineBrakesControllerSuppressionStart")
        Add("EngineBrakesControllerContinuousServiceStart")

        Add("EngineBrakesControllerEmergencyStart")
        'max application rate if its ever different from the max we've already used.
        Add("EngineBrakesControllerMaxApplicationRate")
        Add("EngineBrakesControllerMaxQuickReleaseRate")
        Add("EngineBrakesControllerMaxReleaseRate")
        Add("EngineBrakesControllerEmergencyApplicationRate")
        'this is the system pressure reading but without the regulator reducing pressure
        Add("EngineBrakesControllerMinSystemPressure")
        Add("EngineBrakesControllerMaxSystemPressure")
        Add("EngineBrakesControllerEmergencyBrakeTimePenalty")
        Add("EngineBrakesControllerMinPressureReduction")
        Add("EngineBrakesControllerFullServicePressureDrop")
        Add("EngineBrakesControllerMaxPressureDropInNormalApplication")
        Add("EngineBrakesControllerHasProportionalBrake")
        Add("EngineBrakesProportionalBrakeLag")
        Add("EngineBrakesProportionalBrakeOutputReleasedPressure")
        Add("EngineBrakesProportionalBrakeOutputAppliedPressure")
        Add("EngineBrakesProportionalBrakeInputReleasedPressure")
        Add("EngineBrakesProportionalBrakeInputAppliedPressure")
        'This determines how much or little the engine brake affects the brake cylinder pressure
        Add("BrakesEngineBrakeType")
        'This determines if and how much abd how the trainbrakes will affect the 
        'pipe pressure or brake cylinder pressure and
        Add("BrakesTrainBrakeType")
        'Engine Brake Controller readiness values
        Add("EngineBrakesControllerMinContinuousService")
        Add("EngineBrakesControllerMaxContinuousService")

        'Engine Controllers
        Add("EngineControllers")
        Add("BrakesEngineControllers")
        Add("RegulatorValveType")
        Add("RegulatorSecondValveStartPosition")
        Add("RegulatorPilotValveExponent")
        Add("RegulatorSecondValveExponent")
        Add("RegulatorPilotValveFullOpenning")
        Add("RegulatorMainValveInitialOpenning")

        'Steam Blower - tsf engineconfig specific
        Add("SteamBlowerEffectExponent")
        Add("SteamBlowerEfficiencyExponent")
        Add("SteamBlowerMaxSteamUsageRate")
        Add("SteamBlowerMaxProportionOfBlastEffect")

        'WaterScoop
        Add("SteamWaterScoopMinPickupSpeed")
        Add("SteamWaterScoopMaxPickupSpeed")
        Add("SteamWaterScoopResistance")
        Add("SteamWaterScoopMaxPickupRate")

        'Steam Fireman '01-05-02 '28-1-03 remain
        Add("SteamFiremanConditionLossRateConstant")
        Add("SteamFiremanConditionGainRateConstant")
        Add("SteamFiremanEnergyLossRateConstant")
        Add("SteamFiremanEnergyGainRateConstant")
        Add("SteamFiremanMaxConstantFiringRate")
        Add("SteamFiremanMaxPossibleFiringRate")
        Add("SteamFiremanEnergyUsedPerPoundOfCoal")
        Add("SteamFiremanIsMechanicalStoker")

        'Steam Oil Burner
        'for diesel oil burners
        Add("SteamOilBurnerMinBurnRate")
        Add("SteamOilBurnerMaxBurnRate")

        'Oil Control Parameters
        Add("SteamOilBurnerControlExponent")
        Add("SteamOilBurnerSteamFromOnePoundOfOilBurnt")
        Add("SteamOilBurnerMaxRateOfTempChange")
        Add("SteamOilBurnerEfficiencyExponent")

        Add("SteamOilBurnerMinBurnerTemperature")
        Add("SteamOilBurnerMaxBurnerTemperature")
        Add("SteamOilBurnerTemperatureChnageExponent")
        Add("SteamOilBurnerSteamGenerationExponent")
        Add("SteamOilBurnerSmokeForOnePoundOfOil")
        Add("SteamOilBurnerSteamFuelType")

        'Cylinder Cocks
        Add("SteamCylinderCocksOperation")

        ' Cutoff Controller - TSF enginspecific
        Add("CutoffMaxReverse")
        Add("CutoffMaxForward")
        Add("SteamSmallestCutoff")

        ' Special Effects - supplied in engine file
        Add("NumberOfDamperSteps")

        'MSTS specific
        Add("IsTenderRequired")

        'Non-Standard (Coaches)
        Add("Handbrake")
        Add("AntiSlip")

        ' Passenger Cabing Tokens
        Add("Inside")
        Add("PassengerCabinFile")
        Add("PassengerCabinHeadPos")
        Add("Thumbnail")

        'Passenger View Points
        Add("HeadOut")
        Add("Mirror")
        Add("Wiper")

        ' Door
        Add("Door")

        'Pantograph
        Add("Pantograph")

        'Coach Wagon Types - do for engines as well
        Add("Wheelset")

        Add("IntakePoint")
        Add("FreightGrain")
        Add("FreightCoal")
        Add("FreightGravel")
        Add("FreightSand")

        Add("FuelWater")
        Add("FuelCoal")
        Add("FuelDiesel")
        Add("SpecialMail")
        Add("FreightAnim")

        Add("EngineOperatingProcedures")


        '*******************************************************
        'TrainItem stuff

        ' TrItemRefs
        Add("TrItemRefs")
        Add("TrItemRef")
        Add("TrItemId")
        Add("TrItemSData")
        Add("TrItemPData")
        Add("TrItemRData")
        Add("TrItemSRData")
        Add("TrItemTable")
        Add("EmptyItem")
        Add("SignalItem")
        Add("PickupItem")
        Add("PlatformItem")
        Add("HazzardItem")
        Add("CarSpawnerItem")
        Add("SidingItem")
        Add("LevelCrItem")
        Add("SpeedPostItem")
        Add("SoundRegionItem")
        Add("CrossoverItem")

        'Wagon tokens
        Add("TrainWagons")
        Add("WagonType")
        Add("CoupledWith")
        Add("WagonData")

        'Engine tokens
        Add("EngineData")
        Add("FirstWagon")

        'Wagon quick definitions (to check if wagon is inverted or not)
        Add("QDirection")
        Add("EngineVariables")
        Add("TrainData")

        'Wagon is flipped on track, lights on the other end
        Add("Inverse")
        Add("Flip")

        'Train Wagon stuff
        Add("NotCoupledToActiveTrain")

        'Train tokens
        Add("NextWagonUID")
        Add("Durability")

        'Train Special Effects
        Add("Effects")
        Add("FrontView")
        Add("LeftView")
        Add("RightView")

        '---Wagon Cab Sounds
        '-- Steam locomotive sounds
        Add("HornFX")
        Add("BellFX")
        Add("AlerterFX")
        Add("SteamSpecialEffects")
        Add("CylindersFX")
        Add("DrainpipeFX")
        Add("StackFX")
        Add("SafetyValvesFX")
        Add("WhistleFX")
        Add("DieselSpecialEffects")
        Add("Exhaust1")
        Add("Exhaust2")

        ' TrainItemRefs
        Add("Marker")
        Add("Coords")
        Add("mapmm")

        'Signal item
        Add("TrItemSignal")

        ' Pickup Item
        Add("TrItemDest")
        Add("TrDestName")
        Add("TrDestNameId")
        Add("NumSections")

        ' Path stuff
        Add("MainRoute")
        Add("NumPaths")
        Add("ClearanceDist")

        'Interior Passenger View Parameters
        Add("Camera")
        'Types of Cameras
        Add("CamType")
        Add("CamTypeBrick")
        Add("CamTypeFrontTracking")
        Add("CamTypeRearTracking")
        Add("CamTypePassenger")
        Add("CamTypeCab")

        'new camera types
        Add("CamTypeSpotter")
        Add("CamTypeDerail")
        Add("CamTypeHeadOut")

        'new camera for doing couplings
        Add("CamTypeCoupling")

        'new camera type
        Add("CamTypeYard")

        'Camera Control Mode
        Add("CamControlNo")
        Add("CamControlRotate")
        Add("CamControlFull")
        Add("CamControlStrafe")
        Add("CamControlIsometric")
        Add("CamControlViewSwitch")
        Add("CamControlTethered")
        Add("CamControlDerail")

        'new camera control
        Add("CamControlCoupling")

        'new camera control
        Add("CamControlYard")

        'Other stuff
        Add("WagonNum")
        Add("RotationLimit")
        Add("Fov")
        Add("ZClip")
        Add("CameraOffset")
        Add("ObjectOffset")

        ' TrackDB stuff
        Add("Subpath")
        Add("FileIndex")

        ' NEW GUI TOKENS

        Add("TrGUI_Editbox_Vars")
        Add("TrGUI_Editbox_Focus_Lock")
        Add("TrGUI_Editbox_Alphanumeric")

        Add("TrGUI_Listbox_Node")
        Add("TrGUI_List_Slots")
        Add("TrGUI_Listbox_SlotHt")
        Add("TrGUI_Listbox_Max")
        Add("TrGUI_Listbox_Min_Slots")
        Add("TrGUI_Listbox_Slider")
        Add("TrGUI_Scroll_Delay")

        Add("TrGUI_Region_Name")
        Add("TrGUI_Region_Surf")
        Add("TrGUI_Region_Disabled")
        Add("TrGUI_Region_Dis_Surf")
        Add("TrGUI_Region_Area")
        Add("TrGUI_Region_Cursor")
        Add("TrGUI_Region_Parent")
        Add("TrGUI_Region_Layer")
        Add("TrGUI_Region_Drag_Target")
        Add("TrGUI_Region_Font")
        Add("TrGUI_Region_DisFont")
        Add("TrGUI_Region_Shadow_Font")
        Add("TrGUI_Region_TextArea")
        Add("TrGUI_Region_Text_Owned")

        Add("TrGUI_Slider_Vertical")
        Add("TrGUI_Slider_Centre")
        Add("TrGUI_Slider_Min_Max")
        Add("TrGUI_Slider_Quantized")
        Add("TrGUI_Slider_Back")
        Add("TrGUI_Slider_Area")

        Add("TrGUI_Tooltip_Text")
        Add("TrGUI_Drag_Bitmap")
        Add("TrGUI_Text_Pos")

        Add("TrGUI_Mouse_LDn")
        Add("TrGUI_Mouse_RDn")
        Add("TrGUI_Mouse_LDblClick")
        Add("TrGUI_Mouse_RDblClick")
        Add("TrGUI_Mouse_LUp")
        Add("TrGUI_Mouse_RUp")
        Add("TrGUI_Mouse_LHeld")
        Add("TrGUI_Mouse_RHeld")
        Add("TrGUI_Mouse_Focus")

        Add("TrGUI_Hotspot")
        Add("TrGUI_Cursor_Surfs")
        Add("TrGUI_Widget")

        Add("TrGUI_Icon_Set")
        Add("TrGUI_Next_Screen")
        Add("TrGUI_Parent_Screen")
        Add("TrGUI_Loading_Screen")
        Add("TrGUI_Textbox_Slider")

        Add("TrGUI_IOM_Filename")
        Add("TrGUI_Debrief_Screen")

        'New Tokens 14/1/2003
        Add("TrGUI_Up_Button")
        Add("TrGUI_Dn_Button")
        Add("TrGUI_Num_Lines")
        Add("TrGUI_Onoff_Dn_Surf")
        Add("TrGUI_Onoff_Radio")
        Add("TrGUI_Onoff_Popup_Centre")
        Add("TrGUI_Timeout")
        Add("TrGUI_Popup_Non_Modal")
        Add("TrGUI_Button_Down_Surf")
        Add("TrGUI_Button_Down_Font")
        Add("TrGUI_Button_Group")
        Add("TrGUI_Group_Max_On")
        Add("TrGUI_State3_Hi_Font")
        Add("TrGUI_State3_Hi_Surf")
        Add("TrGUI_ComboButton_Popup")
        Add("TrGUI_ComboButton_Listbox")
        Add("TrGUI_ComboButton_Display_Region")
        Add("TrGUI_ComboButton_Open_Up")
        Add("TrGUI_ComboButton_Use_Bitmaps")
        Add("TrGUI_ComboButton_No_Text")
        Add("TrGUI_ComboButton_Listbox_Sound")
        Add("TrGUI_Overlay_Type")
        Add("TrGUI_Anim_Frame_Area")
        Add("TrGUI_Anim_Num_Frames")
        Add("TrGUI_Anim_Delay")
        Add("TrGUI_Anim_Reverse")
        Add("TrGUI_Anim_Loop")
        Add("TPoleConfigData")
        Add("TPoleConfig")
        Add("Config")
        Add("Separation")
        Add("ESD_Bounding_Box")
        Add("ESD_Tunnel")
        Add("ESD_Complex_Box")
        Add("ESD_Complex")
        Add("ESD_Sphere")
        Add("ESD_Alternative_Texture")
        Add("ESD_Shape_Count")
        Add("ESD_Detail_Level")
        Add("ESD_No_Visual_Obstruction")
        Add("ESD_Snapable")
        Add("ESD_Software_Dlev")
        Add("ESD_SubObj")
        Add("ESD_Headlight")

        ' Platform tokens
        Add("PlatformName")
        Add("PlatformData")
        Add("PlatformTrItemData")
        Add("PlatformMinWaitingTime")
        Add("PlatformNumPassengersWaiting")

        ' Cars tokens
        Add("SpeedRange")
        Add("PickupType")
        Add("PickupAnimData")
        Add("PickupCapacity")
        Add("PickupTrItemData")

        ' CarSpawner tokens
        Add("CarFrequency")
        Add("CarAvSpeed")
        Add("CarSpawnerTrItemData")

        ' Siding tokens
        Add("SidingName")
        Add("SidingData")
        Add("SidingTrItemData")

        'Level crossing tokens
        Add("LevelCrParameters")
        Add("LevelCrData")
        Add("LevelCrTiming")
        Add("LevelCrTrItemData")

        'Speedpost tokens
        Add("SpeedpostFlags")
        Add("SpeedpostNumber")
        Add("SpeedpostTrItemData")
        Add("Speedpost_Set_Count")
        Add("Speedpost_Set")
        Add("Speed_Sign_Shape")
        Add("Speed_Warning_Sign_Shape")
        Add("Speed_Resume_Sign_Shape")
        Add("Speed_Digit_Tex")
        Add("Milepost_Shape")
        Add("Milepost_Digit_Tex")
        Add("Restricted_Shape")
        Add("End_Restricted_Shape")
        Add("Speed_Text_Size")
        Add("Milepost_Text_Size")

        'Crossover tokens
        Add("CrossoverTrItemData")

        'Track database file contents
        Add("TrackType")
        Add("Style")

        '   gantry stuff
        Add("GantrySets")
        Add("GantrySet")
        Add("GantryTable")
        Add("GantryTableEntry")
        Add("Distance")
        Add("GantryInfo")
        Add("GantryShape")
        Add("GantrySize")
        Add("Width")
        Add("Height")

        ' for tree site file
        Add("TreeTexture")
        Add("TreeSize")

        'bird sounds
        Add("Birds")
        Add("Idle_Key")
        Add("Idle_Key2")
        Add("Surprise_Key_Left")
        Add("Surprise_Key_Right")
        Add("Success_Scarper_Key")
        Add("Fail_Scarper_Key")

        ' sound region
        Add("SoundregionTrackType")
        Add("SoundregionRoty")

        ' Player objects
        Add("Players")
        Add("Player")
        Add("CabView")
        Add("CabViewType")
        Add("CabViewFile")
        Add("CabViewWindow")
        Add("CabViewWindowFile")
        Add("CabViewControls")
        Add("Gauge")
        Add("Dial")
        Add("Digital")
        Add("DigitalClock")
        Add("AnalogueClock")
        Add("MultiStateDisplay")
        Add("CabSignalDisplay")
        Add("TwoState")
        Add("TriState")
        Add("CombinedControl")
        Add("Lever")
        Add("Firebox")
        Add("ZeroPos")
        Add("PositiveColour")
        Add("NegativeColour")
        Add("DecreaseColour")
        Add("ControlColour")
        Add("Orientation")
        Add("Units")
        Add("Pivot")
        Add("ScalePos")
        Add("Accuracy")
        Add("AccuracySwitch")
        Add("LeadingZeros")
        Add("Justification")
        Add("States")
        Add("State")
        Add("SwitchVal")
        Add("MouseControl")
        Add("NumFrames")
        Add("NumPositions")
        Add("NumValues")
        Add("DirIncrease")

        ' GLOBAL CONFIG PARAMETERS
        Add("RouteID")
        Add("Name")
        Add("Description")
        Add("Electrified")
        Add("Mountains")
        Add("OverheadWireHeight")
        Add("PassengerRuleSet")
        Add("FreightRuleSet")
        Add("SignalSet")
        Add("TrackGauge")

        'Weather and Seasons
        Add("Era")
        Add("Environment")
        Add("SpringClear")
        Add("SpringRain")
        Add("SpringSnow")
        Add("SummerClear")
        Add("SummerRain")
        Add("SummerSnow")
        Add("AutumnClear")
        Add("AutumnRain")
        Add("AutumnSnow")
        Add("WinterClear")
        Add("WinterRain")
        Add("WinterSnow")
        Add("TerrainErrorScale")
        Add("RouteStart")

        'Loading screen Parameters
        '   may become separated into a loading screen file - but probably just another config parameter
        Add("LoadingScreen")

        'Some more parameters
        Add("MilepostUnitsMiles")
        Add("MilepostUnitsKilometers")
        Add("MaxLineVoltage")
        Add("DefaultSignalSMS")
        Add("DefaultCrossingSMS")
        Add("DefaultWaterTowerSMS")
        Add("DefaultCoalTowerSMS")
        Add("DefaultDieselTowerSMS")
        Add("TempRestrictedSpeed")


        'TDB entries
        Add("PathID")

        'The saved file in TSF format
        '  Config file instantisation
        Add("Mode")
        Add("Briefing")
        Add("Player_Train_Config")
        Add("CoalLevel")
        Add("WaterLevel")
        Add("FuelLevel")
        Add("StartingSpeed")
        Add("EndingSpeed")

        'Derived from ACT and default TDB file
        Add("Season")
        Add("Weather")
        Add("StartTime")
        Add("Hazards")
        Add("Animals")
        Add("Workers")
        Add("Debris")
        Add("Voltage")
        Add("Difficulty")
        Add("Severity")
        Add("StationProperties")
        Add("Station")
        Add("ID")
        Add("Value")
        Add("FailedSignals")
        Add("FailedSignal")
        Add("FreightPoints")
        Add("FreightPoint")
        Add("Action")
        Add("MailPoints")
        Add("MailPoint")
        Add("ActivityObjects")
        Add("ActivityObject")
        Add("ActivityRestrictedSpeedZones")
        Add("ActivityRestrictedSpeedZone")
        Add("ActivityFailedSignals")
        Add("ActivityFailedSignal")

        'Added for 'wdb' file
        Add("Tile")
        Add("ObjectType")
        Add("Events")
        Add("Location")
        Add("Trigger")
        Add("Outcomes")

        'ACT / ENG specific
        ' these are compile functions and variables
        Add("PickupIdAndAmount")
        Add("TextToDisplayOnCompletionIfTriggered")
        Add("TextToDisplayOnCompletionIfNotTriggered")
        Add("TextToDisplayDescriptionOfTask")
        Add("BreakSpeedRecord")
        Add("CoupleToTrainset")
        Add("LeaveWagons")
        Add("PickedUpPassengers")
        Add("PickedUpCargo")
        Add("ReachedSpeed")
        Add("Time")
        Add("AITrains")

        'dont need to add traffic db stuff unless they're to be used in editing mode

        '< TrafficDefinition
        Add("Traffic_Definition")
        Add("Service_Definition")
        Add("Train_Config")
        Add("Reversable_Event")
        Add("ActivitySuccessText")
        Add("ActivityFailText")
        Add("TriggerOnStop")
        Add("CompleteActivity")
        Add("IncActLevel")
        Add("DecActLevel")
        Add("ActivateEvent")
        Add("RestoreActLevel")
        Add("DisplayMessage")
        Add("PlaySound")
        Add("ActivitySuccess")
        Add("ActivityFail")
        Add("StartIgnoringSpeedLimits")
        Add("StopIgnoringSpeedLimits")
        Add("Activation_Level")
        Add("EventCategoryLocation")
        Add("EventCategoryTime")
        Add("EventCategoryAction")
        Add("EventTypeLocation")
        Add("EventTypeTime")
        Add("NextServiceUID")
        Add("NextActivityObjectUID")
        Add("EventTypeAllStops")
        Add("EventTypePickUpPassengers")
        Add("EventTypePickUp")
        Add("EventTypeReachSpeed")
        Add("EventTypePickUpWagons")
        Add("EventTypeDropOffWagonsAtLocation")
        Add("EventTypeAssembleTrain")
        Add("EventTypeAssembleTrainAtLocation")

        'ACT file specific
        Add("Wagon_List")
        Add("TimeTable")
        Add("StartInWorld")
        Add("EndInWorld")
        Add("StationStop")
        Add("PlatformStartID")
        Add("PlatformEndID")
        Add("ArrivalTime")
        Add("MinWaitingTime")
        Add("DepartTime")
        Add("DistanceDownPath")
        Add("Efficiency")
        Add("SkipCount")

        'PAT files instantised
        Add("TrackPDPs")
        Add("TrackPDP")
        Add("TrackPaths")
        Add("TrackPath")
        Add("TrPathName")
        Add("TrPathStart")
        Add("TrPathEnd")
        Add("TrPathNodeSid")
        Add("TrPathPDPRef")
        Add("TrPathNodes")
        Add("TrPathNode")
        Add("TrPathFlags")

        'For sms files
        Add("ScalabiltyGroup")
        Add("Streams")
        Add("Stream")
        Add("Triggers")
        Add("Discrete_Trigger")
        Add("Variable_Trigger")
        Add("Initial_Trigger")
        Add("Dist_Travelled_Trigger")
        Add("Random_Trigger")
        Add("Delay_Min_Max")
        Add("Volume_Min_Max")
        Add("Dist_Min_Max")
        Add("Speed_Inc_Past")
        Add("Speed_Dec_Past")
        Add("Distance_Inc_Past")
        Add("Distance_Dec_Past")
        Add("Variable1_Inc_Past")
        Add("Variable1_Dec_Past")
        Add("Variable2_Inc_Past")
        Add("Variable2_Dec_Past")
        Add("Variable3_Inc_Past")
        Add("Variable3_Dec_Past")
        Add("PlayOneShot")
        Add("FileList")
        Add("File")
        Add("SelectionMethod")
        Add("RandomSelection")
        Add("SequentialSelection")
        Add("StartLoop")
        Add("StartLoopRelease")
        Add("ReleaseLoopRelease")
        Add("ReleaseLoopReleaseWithJump")
        Add("EnableTrigger")
        Add("DisableTrigger")
        Add("Volume")
        Add("Stereo")
        Add("LoadAllWaves")
        Add("Priority")
        Add("SetStreamVolume")
        Add("Ignore3d")
        Add("VolumeCurve")
        Add("FrequencyCurve")
        Add("SpeedControlled")
        Add("DistanceControlled")
        Add("Variable1Controlled")
        Add("Variable2Controlled")
        Add("Variable3Controlled")
        Add("CurvePoints")
        Add("Granularity")
        Add("Activation")
        Add("Deactivation")

        'For sound regions
        Add("PassengerCam")
        Add("CabCam")
        Add("ExternalCam")

        Add("SoundTimer")
        Add("AudioStream")

        'Not sure if needed anymore
        Add("SoundSystem")
        Add("TrainMinMaxDistance")
        Add("AmbientMinMaxDistance")
        Add("Rolloff")

        ' Monitoring system parameters
        ' Used by tr_monitor for debriefing
        Add("MonitoringDeviceMonitorTimeLimit")
        Add("MonitoringDeviceAlarmTimeLimit")
        Add("MonitoringDevicePenaltyTimeLimit")
        Add("MonitoringDeviceCriticalLevel")
        Add("MonitoringDeviceResetLevel")
        Add("MonitoringDeviceAppliesFullBrake")
        Add("MonitoringDeviceAppliesEmergencyBrake")
        Add("MonitoringDeviceAppliesCutsPower")
        Add("MonitoringDeviceAppliesShutsDownEngine")
        Add("MonitoringDeviceAlarmTimeBeforeOverSpeed")
        Add("MonitoringDeviceResetOnZeroSpeed")
        Add("MonitoringDeviceResetOnZeroThrottle")
        Add("MonitoringDeviceResetOnDirectionNeutral")
        Add("MonitoringDeviceResetOnEngineAtIdle")
        Add("MonitoringDeviceResetOnBrakeOff")
        Add("MonitoringDeviceResetOnBrakeFullyOn")
        Add("MonitoringDeviceResetOnDynamicBrakeOff")
        Add("MonitoringDeviceResetOnDynamicBrakeOn")
        Add("MonitoringDeviceResetOnResetButton")
        Add("MonitoringDeviceDoesSuppressionReset")
        Add("MonitoringDeviceTriggerOnOverspeed")
        Add("MonitoringDeviceTriggerOnHighCurrent")
        Add("MonitoringDeviceTriggerOnLowMainResPressire")
        Add("MonitoringDeviceTriggerOnOverRPM")
        Add("MonitoringDeviceTriggerOnTrackOverspeed")
        Add("MonitoringDeviceTriggerOnTrackOverspeedMargin")

        'Tags that share the same parameters as monitoring system parameters
        Add("AWSMonitor")
        Add("VigilanceMonitor")
        Add("EmergencyStopMonitor")
        Add("OverspeedMonitor")

        'Level crossing parameters
        Add("LCRegion")
        Add("DEMRegion")
        Add("Region")


        'General sound handle data (in S file)
        Add("FileSampleSize")
        Add("FileSamples")
        Add("FileSampleBytes")
        Add("BigEndian")
        Add("SampleFiles")
        Add("SampleFile")
        Add("SFlags")


        'For lighting settings
        Add("Light")
        Add("Conditions")
        Add("Headlight")
        Add("Unit")
        Add("Penalty")
        Add("Control")
        Add("Service")
        Add("TimeOfDay")
        Add("ActiveCab")
        Add("InactiveCab")
        Add("FadeIn")
        Add("FadeOut")
        Add("Duration")
        Add("LightColour")
        Add("Azimuth")
        Add("Transition")
        Add("Cycle")

        'Serialisation
        Add("Serial")
        Add("SaveHeader")
        Add("SaveTDBs")
        Add("SaveTDB")
        Add("SaveRDB")
        Add("SaveTDBNodes")
        Add("SaveTDBNode")
        Add("SaveTrItems")
        Add("SaveTrItem")
        Add("SaveVNodeOwners")
        Add("SaveObj")
        Add("SaveStatic")
        Add("SaveCollobj")
        Add("SavePhysobj")
        Add("SaveWagon")
        Add("SaveEngine")
        Add("SaveTrain")
        Add("SaveController")
        Add("SaveActivity")
        Add("SaveEvents")
        Add("SaveEvent")
        Add("SaveServices")
        Add("SaveService")
        Add("SaveActObjs")
        Add("SaveActObjWagonList")
        Add("SaveActObjSpeedMon")
        Add("SaveWagonUIDs")
        Add("SaveDebrief")
        Add("SaveTitle")
        Add("SaveSuccessfulStrings")
        Add("SaveSuccessfulString")
        Add("SaveUnSuccessfulStrings")
        Add("SaveUnSuccessfulString")
        Add("SaveTimetableEntries")
        Add("SaveTimetableEntry")
        Add("SaveWorkOrderEntries")
        Add("SaveWorkOrderEntry")
        Add("SaveWorkOrderType")
        Add("SaveWorkOrderTaskText")
        Add("SaveWorkOrderWagonIds")
        Add("SaveWorkOrderLocationText")
        Add("SaveWorkOrderNotesText")
        Add("SaveWorkOrderCompleted")
        Add("SaveSStops")
        Add("SaveSStop")
        Add("SaveTrFollower")
        Add("SaveAIWagons")
        Add("SaveAIWagon")
        Add("SaveSPUnavail")
        Add("SaveSP")

        '  Added for VALMETO Project
        Add("Version_Route")
        Add("Version_TrainDB")
        Add("Version_Consist")
        Add("Version_Path")
        Add("Version_Traffic")
        Add("Version_Service")
        Add("Player_Traffic_Definition")
        Add("Player_Service_Definition")
        Add("Tr_Activity")

        'VALMETO specific
        Add("CrashProbability")
        Add("TrackDB")
        Add("PassengerCapacity")
        Add("RunUpTimeToMaxForce")
        Add("VolumeTweak")

        'Trainsim Recorder
        Add("GravityScale")
        Add("DerailScale")
        ' These are among the last names numbered from the &H4004B base before the explicit id on
        ' profile. Adding or removing names anywhere between Tr_Worldfile and profile shifts only
        ' the ids in that range; profile and the names after it keep theirs.
        Add("TimetableTollerance")

        'DemLookup.ini file
        Add("DEMPath")

        ' The UI suffix makes the literal a UInteger. Without it, the hex literal would be a
        ' negative Integer constant that cannot be passed as a UInteger id. The explicit value
        ' moves the counter close to the top of the UInteger range, and the names after it are
        ' numbered upward from here.
        Add("profile", &HFFFFFEFFUI)

        'added 8-May-2006 for ORTS
        'this file defines inheritance 
        Add("inherits")
        Add("protect")
        Add("lighting")
        Add("alpha_test_mode")
        Add("mipmaplodbias")
        Add("zbuffer_mode")
        Add("u_scale")
        Add("v_scale")
        Add("parts")
        Add("part")
        Add("sub_object_id")
        Add("smooth_group")
        Add("extrusion")
        Add("end_shape")
        Add("shape_array")
        Add("min_seg_len")
        Add("max_seg_len")
        Add("at_start")
        Add("at_end")
        Add("flip_end")
        Add("interval")
        Add("offset")
        Add("detail_levels")
        Add("detail_level")
        Add("detail_quality")
        Add("detail_distance")
        Add("object")
        Add("ignore")
        Add("title")
        Add("author")
        Add("url")
        Add("aliases")
        Add("alias")
        Add("settings")
        Add("installations")
        Add("installation")
        Add("current")
        Add("subfolder")

        'ORTSContentPackage.dat file
        Add("package")
        Add("wf_unicode")

        'ORTS .w files
        Add("min_seg_angle")
        Add("clear_vertices")
        Add("mirror_x")
        Add("mirror_z")
        Add("drop")
        Add("drop_part")
        Add("owner_name")
        Add("owner_email")
        Add("origin")
        ' "owner_key" is the 50th name after profile and takes &HFFFFFF31, the highest id
        ' Initialise assigns. That leaves 206 automatic ids up to &HFFFFFFFF. One more automatic
        ' Add after those would make the counter increment in Add overflow.
        Add("owner_key")
    End Sub

#End Region

End Class
