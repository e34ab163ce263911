/*
 * Builds a fixed table of access entries and hands it back as a list. Each entry pairs a
 * comma-separated string with a second identifier string and three boolean flags. All of these go
 * straight to the AuthInfo constructor. In the first string, a leading section prefix is shared by
 * a run of entries and an item key follows it. Nothing is read from storage or configuration, so
 * adding, removing or changing an entry means editing the body of GetAll, and no state survives
 * between calls.
 */
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Web;

namespace ObmeNix.Models
{
    /// <summary>
    /// The class holds no fields; its whole content is the table built inside GetAll. Any instance
    /// therefore yields the same entries as any other, and creating one costs nothing beyond the
    /// object itself.
    /// </summary>
    public class AuthConfig
    {
		/// <summary>
		/// NoInlining tells the JIT never to inline this method, so it keeps its own frame wherever
		/// it is called. Every call constructs a brand-new list and brand-new AuthInfo objects, in
		/// the exact order the Add calls appear below.
		/// </summary>
		[MethodImpl(MethodImplOptions.NoInlining)]public List<AuthInfo> GetAll()
		{
			// The list starts empty and only grows through the Add calls that follow. The instance
			// is created per call, so it belongs to whichever caller receives it.
			List<AuthInfo> result = new List<AuthInfo>();

			// This is the only entry whose first string carries two items after the section
			// prefix, giving three comma-separated parts instead of two. Code that splits these
			// strings on commas sees one more piece here than anywhere else. Its section passes
			// true, true, true for the three flags.
			result.Add(new AuthInfo("bodega_etiquetas, bes_sector, bes_tipo", "BodegaEtiquetas", true, true, true));
			result.Add(new AuthInfo("bodega_etiquetas, bes_bodega", "BodegaListado", true, true, true));
			result.Add(new AuthInfo("bodega_etiquetas, bes_gruposlin", "BodegaEqtv", true, true, true));
			result.Add(new AuthInfo("bodega_etiquetas, bes_orden", "BodegaOrden", true, true, true));
			result.Add(new AuthInfo("bodega_etiquetas, bes_posi_lin", "BodegaArtServ", true, true, true));
			result.Add(new AuthInfo("bodega_etiquetas, bes_sector_venta", "BodegaSecVenta", true, true, true));
			result.Add(new AuthInfo("bodega_etiquetas, bes_sector_venta_admin", "BodegaSecVentaAdmin", true, true, true));
			result.Add(new AuthInfo("bodega_etiquetas, bes_sec_premium", "BodegaPremiumAdmin", true, true, true));

			// From this section on, the first flag is false except in the sections that pass true,
			// true, false. Those are orden_reparacion, both presupuestador sections,
			// bodega_etiquetas_snrf_rp, expediciones_inventario and guia.
			result.Add(new AuthInfo("bodega, bd_recogidas_abiertas", "BodegaRecogidasAbiertas", false, true, true));
			result.Add(new AuthInfo("bodega, bd_recogida", "BodegaListaRec", false, true, true));
			result.Add(new AuthInfo("bodega, bd_general", "BodegaPreRecogida", false, true, true));
			result.Add(new AuthInfo("bodega, bd_plazos_limite_cli", "BodegaClientesLP", false, true, true));
			result.Add(new AuthInfo("bodega, bd_procesar_articulos", "BodegaProcArt", false, true, true));
			result.Add(new AuthInfo("bodega, bd_procesar_rec", "BodegaProcRec", false, true, true));
			result.Add(new AuthInfo("bodega, bd_trazabilidad_reparto", "BodegaListaSal", false, true, true));
			result.Add(new AuthInfo("bodega, bd_recepcion_rep", "BodegaRecRep", false, true, true));
			result.Add(new AuthInfo("bodega, bd_rec_premium", "BodegaRecPremium", false, true, true));
			result.Add(new AuthInfo("bodega, bd_control_reenvios", "BodegaControlReenv", false, true, true));
			result.Add(new AuthInfo("bodega, bd_etiqueta_maestra", "BodegaCEtiq", false, true, true));
			result.Add(new AuthInfo("bodega, bd_recogida_artefactos", "BodegaRecogidasArtefactos", false, true, true));
			result.Add(new AuthInfo("bodega, bd_procesar_art_masivo", "BodegaProcesarArtMasivo", false, true, true));
			result.Add(new AuthInfo("bodega, bd_procesar_area_cliente", "BodegaProcesarAreaCliente", false, true, true));
			result.Add(new AuthInfo("bodega, bd_recepcion_reenvios", "BodegaRecepcionReenvios", false, true, true));

			// The recepcion entries follow the same false, true, true pattern as bodega, except
			// rc_general two lines further down.
			result.Add(new AuthInfo("recepcion, rc_asignacion_recepciones", "RecepcionAsigRec", false, true, true));
			result.Add(new AuthInfo("recepcion, rc_pruebas_envio_recepciones", "RecepcionPruebasEnvioRec", false, true, true));
			result.Add(new AuthInfo("recepcion, rc_recepciones_abiertas", "RecepcionRecogidasAbiertas", false, true, true));
			result.Add(new AuthInfo("recepcion, rc_recogida", "RecepcionListaRec", false, true, true));
			// Unlike the rest of its section, this entry passes false as the last flag. Copying a
			// neighbouring line here would silently change that value.
			result.Add(new AuthInfo("recepcion, rc_general", "RecepcionPreRecogida", false, true, false));
			result.Add(new AuthInfo("recepcion, rc_procesar_articulos", "RecepcionProcArt", false, true, true));
			result.Add(new AuthInfo("recepcion, rc_procesar_rec", "RecepcionProcRec", false, true, true));

			// This single-entry section starts the true, true, false pattern, which both
			// presupuestador sections below share.
			result.Add(new AuthInfo("orden_reparacion, or_decision_economica", "ORDecisionEconomica", true, true, false));

			// Both this section and the next contain a validar_presupuestador item. They stay
			// distinct through their prefixes, presupuestador_ort with pt_ here and presupuestador
			// with pr_ below, and through their own second identifiers.
			result.Add(new AuthInfo("presupuestador_ort, pt_validar_presupuestador", "PresupuestadorValidarPresuRT", true, true, false));
			result.Add(new AuthInfo("presupuestador_ort, pt_ver_historico_ort", "PresupuestadorVerHistoricoRT", true, true, false));
			result.Add(new AuthInfo("presupuestador_ort, pt_insertar_modelo_ort", "PresupuestadorInsertarModeloRT", true, true, false));

			result.Add(new AuthInfo("presupuestador, pr_ver_historico", "PresupuestadorHistorico", true, true, false));
			result.Add(new AuthInfo("presupuestador, pr_aceptar_sin_modelo_pa", "PresupuestadorAceptarSinModeloPa", true, true, false));
			result.Add(new AuthInfo("presupuestador, pr_aceptar_rechazar_pa_manual", "PresupuestadorAceptarRechazarPaManual", true, true, false));
			result.Add(new AuthInfo("presupuestador, pr_validar_presupuestador", "PresupuestadorValidarPresu", true, true, false));
			result.Add(new AuthInfo("presupuestador, pr_excesos_responsable", "PresupuestadorExcesos", true, true, false));
			result.Add(new AuthInfo("presupuestador, pr_descuentos_seguro", "PresupuestadorDescuentos", true, true, false));

			// The middle flag is true in every entry of this table, so entries differ only in the
			// first and last flags.
			result.Add(new AuthInfo("reparaciones_pendientes, pe_gestionar_pendientes", "RepPendientesGestionar", false, true, true));
			result.Add(new AuthInfo("reparaciones_pendientes, pe_finalizar_pendientes", "RepPendientesGestFinalizar", false, true, true));
			result.Add(new AuthInfo("reparaciones_pendientes, pe_listar_pendientes_contacto", "RepPendientesListarPendientesContacto", false, true, true));
			result.Add(new AuthInfo("reparaciones_pendientes, pe_listar_solo_reparables", "RepPendientesListarSoloReparables", false, true, true));
			result.Add(new AuthInfo("reparaciones_pendientes, pe_listar_reparables_mayor_filtro", "RepPendientesListarReparablesMayorXDias", false, true, true));
			result.Add(new AuthInfo("reparaciones_pendientes, pe_listar_decisiones_75", "RepPendientesListarDecisiones75", false, true, true));

			result.Add(new AuthInfo("articulos, ar_buscar", "ArticulosBuscar", false, true, true));
			result.Add(new AuthInfo("articulos, ar_listado", "ArticulosListado", false, true, true));
			result.Add(new AuthInfo("articulos, ar_movimientos", "ArticulosMovimientos", false, true, true));
			// The second identifier is not derived mechanically from the key: ar_inventario maps
			// to ArticulosMovimientosInventario. Renaming one of the pair does not rename the
			// other.
			result.Add(new AuthInfo("articulos, ar_inventario", "ArticulosMovimientosInventario", false, true, true));
			result.Add(new AuthInfo("articulos, ar_movimientos_pda", "ArticulosMovimientosPDA", false, true, true));
			result.Add(new AuthInfo("articulos, ar_movimientos_pda_inventario", "ArticulosMovimientosPDAInventario", false, true, true));

			result.Add(new AuthInfo("accesorios, acc_buscar", "AccesoriosBuscar", false, true, true));
			result.Add(new AuthInfo("accesorios, acc_listado", "AccesoriosListado", false, true, true));

			// Most entries here start their second identifier with EntComp, but
			// ec_listado_reenvios_ec maps to ListadoReenviosEc. The section therefore cannot be
			// inferred from the identifier's prefix.
			result.Add(new AuthInfo("entrega_compras, ec_imprimir_packing_list_ent", "EntCompImprPackListEntr", false, true, true));
			result.Add(new AuthInfo("entrega_compras, ec_entrega_compras", "EntCompEntregaCompras", false, true, true));
			result.Add(new AuthInfo("entrega_compras, ec_listado_panel", "EntCompListadoPanel", false, true, true));
			result.Add(new AuthInfo("entrega_compras, ec_redireccionar", "EntCompRedireccionar", false, true, true));
			result.Add(new AuthInfo("entrega_compras, ec_precio_venta_art", "EntCompPrecioVentaArt", false, true, true));
			result.Add(new AuthInfo("entrega_compras, ec_cobrar", "EntCompCobrar", false, true, true));
			result.Add(new AuthInfo("entrega_compras, ec_cocierre_ec", "EntCompCocierre", false, true, true));
			result.Add(new AuthInfo("entrega_compras, ec_corregir_resta", "EntCompCorregirResta", false, true, true));
			result.Add(new AuthInfo("entrega_compras, ec_retractacion_contrato_ec", "EntCompRetractacion", false, true, true));
			result.Add(new AuthInfo("entrega_compras, ec_imprimir_documentos_ec", "EntCompImprimir", false, true, true));
			result.Add(new AuthInfo("entrega_compras, ec_verificar_cierre_reparacion", "EntCompVerificarCierreReparacion", false, true, true));
			result.Add(new AuthInfo("entrega_compras, ec_listado_reenvios_ec", "ListadoReenviosEc", false, true, true));
			result.Add(new AuthInfo("entrega_compras, ec_transferencia_almacen", "EntCompTransferenciaAlmacen", false, true, true));

			// The ex_ key prefix also appears in the expediciones_inventario section further down.
			// That section differs in its section name and passes true, true, false rather than
			// false, true, true.
			result.Add(new AuthInfo("expediciones, ex_listado", "ExpedicionesSalidaListado", false, true, true));
			result.Add(new AuthInfo("expediciones, ex_listado_adm", "ExpedicionesListadoAdministracion", false, true, true));
			result.Add(new AuthInfo("expediciones, ex_listado_eqtv", "ExpedicionesSalidaListadoEqtv", false, true, true));
			result.Add(new AuthInfo("expediciones, ex_anular", "ExpedicionesAnularSalida", false, true, true));
			result.Add(new AuthInfo("expediciones, ex_agencia", "ExpedicionesCrearSalidaAgencia", false, true, true));
			result.Add(new AuthInfo("expediciones, ex_finalizar", "ExpedicionesFinalizarSalidas", false, true, true));

			result.Add(new AuthInfo("devoluciones, dv_listado", "DevolucionesListado", false, true, true));
			result.Add(new AuthInfo("devoluciones, dv_anular", "DevolucionesAnular", false, true, true));
			result.Add(new AuthInfo("devoluciones, dv_imprimir_packing_d", "DevolucionesImprimirPackL", false, true, true));

			result.Add(new AuthInfo("cuadranteunidad, cu_listado_limitacion", "ListadoLimitacionPuntos", false, true, true));
			result.Add(new AuthInfo("cuadranteunidad, cu_listado_general_limitacion", "ListadoGeneralLimitacion", false, true, true));
			// This identifier mixes an underscore into its name, while most identifiers in the
			// table are plain joined words. It is stored exactly as written.
			result.Add(new AuthInfo("cuadranteunidad, cu_entrega_reenvio_nacex", "Cuadranteunidad_EntregaReenvioNacex", false, true, true));

			result.Add(new AuthInfo("integraciones, in_listado_integradores", "IntIntegradoresEstado", false, true, true));
			result.Add(new AuthInfo("integraciones, in_listado_errores_integradores", "IntIntegradoresErrores", false, true, true));
			result.Add(new AuthInfo("integraciones, in_listado_descargados_cuadrante", "IntIntDescargadosCuadrante", false, true, true));
			result.Add(new AuthInfo("integraciones, in_listado_integrados_cuadrante", "IntIntIntegradosCuadrante", false, true, true));
			result.Add(new AuthInfo("integraciones, in_listado_errores_cuadrante", "IntIntErroresCuadrante", false, true, true));
			result.Add(new AuthInfo("integraciones, in_listado_cuadrante_pendientes", "IntIntCuadrantesPendientes", false, true, true));
			result.Add(new AuthInfo("integraciones, in_consultar_cuadrante_integrado", "IntIntConsultarCuadranteIntegrado", false, true, true));
			result.Add(new AuthInfo("integraciones, in_consultar_trazas_cuadrante", "IntIntConsultarTrazasCuadrante", false, true, true));

			result.Add(new AuthInfo("ia_administracion, ia_integradores", "IA_ADMIN_Integradores", false, true, true));
			// Within ia_administracion, only this entry passes false as the last flag;
			// ia_integradores just above passes true.
			result.Add(new AuthInfo("ia_administracion, ia_listado_status", "IA_ADMIN_StatusIntegradores", false, true, false));

			// The APK prefix is upper case while most section prefixes are lower case. Any
			// comparison against these strings sees the case exactly as written here.
			result.Add(new AuthInfo("APK, apk_basica", "IA_APK_BASICA", false, true, false));

			// Every entry in APK_monitorear_estados passes false, true, false, and each identifier
			// ends in _IA.
			result.Add(new AuthInfo("APK_monitorear_estados, am_monitorear_reparacion_rapida", "MonitorearReparacionRapida_IA", false, true, false));
			result.Add(new AuthInfo("APK_monitorear_estados, am_monitorear_estados_integracion", "MonitorearEstados_IA", false, true, false));
			result.Add(new AuthInfo("APK_monitorear_estados, am_monitorear_decision_eco", "MonitorearDecisionEco_IA", false, true, false));
			result.Add(new AuthInfo("APK_monitorear_estados, am_monitorear_abono_descuento", "MonitorearAbonoDescuento_IA", false, true, false));
			result.Add(new AuthInfo("APK_monitorear_estados, am_monitorear_motivos_ajuste_mecanico", "MonitorearMotivosAjuste_IA", false, true, false));

			// These keys reuse the bes_ prefix of the bodega_etiquetas section, but they sit under
			// their own section name and pass true, true, false instead of true, true, true.
			result.Add(new AuthInfo("bodega_etiquetas_snrf_rp, bes_snrf", "BodegaSnrf", true, true, false));
			result.Add(new AuthInfo("bodega_etiquetas_snrf_rp, bes_r_premium", "BodegaRPremium", true, true, false));
			result.Add(new AuthInfo("bodega_etiquetas_snrf_rp, bes_p_llave_cas", "BodegaPLlaveCas", true, true, false));
			result.Add(new AuthInfo("bodega_etiquetas_snrf_rp, bes_stock_premium", "BodegaStockPremium", true, true, false));
			result.Add(new AuthInfo("bodega_etiquetas_snrf_rp, bes_envio_premium", "BodegaEnvioPremium", true, true, false));

			// All four inventory entries pass true, true, false and reuse the ex_ key prefix from
			// expediciones. The section name alone separates the two groups.
			result.Add(new AuthInfo("expediciones_inventario, ex_generar_inventario", "GeneracionInventarioEnvios", true, true, false));
			result.Add(new AuthInfo("expediciones_inventario, ex_generar_inventario_filtro", "GeneracionInventarioEnviosFiltro", true, true, false));
			result.Add(new AuthInfo("expediciones_inventario, ex_consultar_inventario", "ConsultarInventarioEnvios", true, true, false));
			result.Add(new AuthInfo("expediciones_inventario, ex_inventariar_equips", "InventariarEnvios", true, true, false));

			// The guia section holds one entry with the true, true, false pattern.
			result.Add(new AuthInfo("guia, ga_listado_urgencias", "ListadoGAUrgencias", true, true, false));

			// The mountboard entry is added last, so it is always the final element of the
			// returned list.
			result.Add(new AuthInfo("mountboard, mb_listado_mountboard", "MtbListado", false, true, true));

			// The list comes back in insertion order with the same contents on every call. It is
			// built fresh each time, so a caller that sorts, filters or edits it leaves later
			// calls unaffected.
			return result;
		}
	}
}
