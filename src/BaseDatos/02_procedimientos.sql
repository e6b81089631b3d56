-- The stored procedures that the dialogs call, as PostgreSQL functions: arguments in the order
-- the Visual Basic code adds them; a status is one row with one column; several result sets
-- are returned as refcursors, in order.

-- A staged key as a number (NULL when it is not one).
create or replace function clave_numerica(clave text) returns integer
language sql immutable as $$
    select case when trim(clave) ~ '^[0-9]+$' then trim(clave)::integer end
$$;

-- The subjects of the English department (facultad's clave_carrera_materia).
create or replace function materias_ingles() returns setof integer
language sql stable as $$
    select m.clave_materia from Materias m join facultad f on m.clave_carrera_materia = f.clave_carrera_materia
$$;

create or replace function Elimina_Datos_Kardex_DUI2(p_cve_unica integer) returns integer
language plpgsql as $$
declare n integer;
begin
    delete from Kardex_DUI where p_cve_unica = 0 or clave_numerica(cve_unica) = p_cve_unica;
    get diagnostics n = row_count;
    return case when n > 0 then 1 else 0 end;
exception when others then
    return -1;
end $$;

-- Empties a staging table: 1 when rows went, 0 when none, -1 on error.
create or replace function vacia_tabla(tabla text) returns integer
language plpgsql as $$
declare n integer;
begin
    execute format('delete from %I', tabla);
    get diagnostics n = row_count;
    return case when n > 0 then 1 else 0 end;
exception when others then
    return -1;
end $$;

create or replace function Elimina_Datos_INSCRIPCIONES_DUI() returns integer
language sql as $$ select vacia_tabla('inscripciones_dui') $$;

create or replace function Elimina_Datos_Grupos_DUI() returns integer
language sql as $$ select vacia_tabla('grupos_dui') $$;

create or replace function Actualizar_KARDEX_DUI() returns integer
language plpgsql as $$
begin
    if not exists (select 1 from Kardex_DUI) then
        return 0;
    end if;
    update Kardex_DUI
    set clave_ciclo_escolar = cic_esc,
        clave_tipo_examen = case upper(trim(tipo_exam)) when 'EX' then 2 when 'TS' then 3 else 1 end;
    return 1;
exception when others then
    return -1;
end $$;

-- Fills the term of a staging table from cic_esc and per_imp: 1 done, 0 empty table, -1 error.
create or replace function actualiza_termino(tabla text) returns integer
language plpgsql as $$
declare hay boolean;
begin
    execute format('select exists (select 1 from %I)', tabla) into hay;
    if not hay then
        return 0;
    end if;
    execute format('update %I set clave_ciclo_escolar = cic_esc, periodo = per_imp', tabla);
    return 1;
exception when others then
    return -1;
end $$;

create or replace function Actualizar_INSCRIPCIONES_DUI() returns integer
language sql as $$ select actualiza_termino('inscripciones_dui') $$;

create or replace function Actualizar_GRUPOS_DUI() returns integer
language sql as $$ select actualiza_termino('grupos_dui') $$;

-- The staged kardex rows of one student and/or one term (NULL: all).
create or replace function kardex_dui_de(p_clave_unica integer, p_ciclo char(9), p_periodo char(2))
returns setof Kardex_DUI language sql stable as $$
    select * from Kardex_DUI d
    where (p_clave_unica is null or clave_numerica(d.cve_unica) = p_clave_unica)
      and (p_ciclo is null or (d.clave_ciclo_escolar = p_ciclo and trim(d.per_imp) = trim(p_periodo)))
$$;

-- Deletes the English Kardex rows that the staged rows replace (same student and term), then
-- returns: students (Alumnos_Carreras), staged rows, ALUMNOS_2_REGISTROS, Materias_Plan and
-- Materias_Revalidadas; or one status row, -1 without staged rows and -2 on error.
create or replace function elimina_ingles_kardex_de(p_clave_unica integer, p_ciclo char(9), p_periodo char(2))
returns setof refcursor language plpgsql as $$
declare
    alumnos refcursor; kardex refcursor; dos_registros refcursor; plan refcursor; revalidadas refcursor;
begin
    if not exists (select 1 from kardex_dui_de(p_clave_unica, p_ciclo, p_periodo)) then
        open alumnos for select -1;
        return next alumnos;
        return;
    end if;
    begin
        delete from Kardex k
        where k.clave_materia in (select materias_ingles())
          and exists (select 1 from kardex_dui_de(p_clave_unica, p_ciclo, p_periodo) d
                      where clave_numerica(d.cve_unica) = k.clave_unica
                        and d.clave_ciclo_escolar = k.clave_ciclo_escolar
                        and trim(d.per_imp) = trim(k.periodo));
    exception when others then
        open alumnos for select -2;
        return next alumnos;
        return;
    end;
    open alumnos for
        select a.clave_unica, a.clave_carrera, a.clave_plan_estudios, a.clave_grado, a.activo, a.generacion
        from Alumnos_Carreras a
        where a.clave_unica in (select clave_numerica(d.cve_unica) from kardex_dui_de(p_clave_unica, p_ciclo, p_periodo) d)
        order by a.clave_unica;
    open kardex for select * from kardex_dui_de(p_clave_unica, p_ciclo, p_periodo);
    open dos_registros for
        select r.clave_unica from ALUMNOS_2_REGISTROS r
        where r.clave_unica in (select clave_numerica(d.cve_unica) from kardex_dui_de(p_clave_unica, p_ciclo, p_periodo) d);
    open plan for select clave_carrera, clave_plan_estudios, clave_materia from Materias_Plan;
    open revalidadas for select clave_carrera, clave_plan_estudios, clave_materia, clave_materia_revalidada from Materias_Revalidadas;
    return next alumnos;
    return next kardex;
    return next dos_registros;
    return next plan;
    return next revalidadas;
end $$;

create or replace function Elimina_Ingles_Kardex2() returns setof refcursor
language sql as $$ select * from elimina_ingles_kardex_de(null, null, null) $$;

create or replace function Elimina_Ingles_Kardex_x_claveunica2(p_clave_unica integer) returns setof refcursor
language sql as $$ select * from elimina_ingles_kardex_de(p_clave_unica, null, null) $$;

create or replace function Elimina_Ingles_Kardex_x_Ciclo(p_ciclo char(9), p_periodo char(2)) returns setof refcursor
language sql as $$ select * from elimina_ingles_kardex_de(null, p_ciclo, p_periodo) $$;

create or replace function Inserta_kardex_para_dui2(
    p_clave_unica integer, p_ciclo char(9), p_periodo char(2), p_clave_grupo char(3), p_clave_materia integer,
    p_tipo_examen integer, p_num_asistencias integer, p_calif char(4), p_edo_materia char(1), p_rpe_profesor integer,
    p_numero_acta char(6), p_fecha_acta timestamp, p_num_oportunidad integer, p_modifico varchar, p_fecha_modificacion timestamp,
    p_tipo_modalidad integer, p_carrera char(3), p_plan integer, p_activo integer, p_generacion integer)
returns integer language plpgsql as $$
begin
    insert into Kardex values (p_clave_unica, p_ciclo, p_periodo, p_clave_grupo, p_clave_materia, p_tipo_examen,
        p_num_asistencias, p_calif, p_edo_materia, p_rpe_profesor, p_numero_acta, p_fecha_acta, p_num_oportunidad,
        p_modifico, p_fecha_modificacion, p_tipo_modalidad, p_carrera, p_plan, p_activo, p_generacion);
    return 1;
exception when others then
    return -1;
end $$;

-- Deletes the term's English enrollments, then returns: status (1, -1 no staged rows, -2
-- error), students, ALUMNOS_2_REGISTROS, the staged lines, clave_carrera_materia,
-- Materias_Plan and Materias_Revalidadas.
create or replace function Elimina_Ingles_AlumnosInscripciones2(p_ciclo char(9), p_periodo char(2))
returns setof refcursor language plpgsql as $$
declare
    estado refcursor; alumnos refcursor; dos_registros refcursor; lineas refcursor;
    carrera refcursor; plan refcursor; revalidadas refcursor;
begin
    if not exists (select 1 from Inscripciones_DUI) then
        open estado for select -1;
        return next estado;
        return;
    end if;
    begin
        delete from AlumnosInscripciones a
        where a.clave_ciclo_escolar = p_ciclo and a.periodo = p_periodo and a.clave_materia in (select materias_ingles());
    exception when others then
        open estado for select -2;
        return next estado;
        return;
    end;
    open estado for select 1;
    open alumnos for
        select a.clave_unica, a.clave_carrera, a.clave_plan_estudios, a.generacion, a.activo
        from Alumnos_Carreras a
        where a.clave_unica in (select clave_numerica(i.cve_unica) from Inscripciones_DUI i)
        order by a.clave_unica;
    open dos_registros for
        select r.clave_unica from ALUMNOS_2_REGISTROS r
        where r.clave_unica in (select clave_numerica(i.cve_unica) from Inscripciones_DUI i);
    open lineas for select cve_unica, cve_mat, cve_gpo, fecha from Inscripciones_DUI;
    open carrera for select clave_carrera_materia from facultad;
    open plan for select clave_carrera, clave_plan_estudios, clave_materia from Materias_Plan;
    open revalidadas for select clave_carrera, clave_plan_estudios, clave_materia, clave_materia_revalidada from Materias_Revalidadas;
    return next estado;
    return next alumnos;
    return next dos_registros;
    return next lineas;
    return next carrera;
    return next plan;
    return next revalidadas;
end $$;

-- 12: the group is not offered that term; 0: the group is full; 1: enrolled; -1: error.
create or replace function Inserta_AlumnosInscripcion_DUI4(
    p_clave_unica integer, p_clave_materia integer, p_clave_grupo char(3), p_ciclo char(9), p_periodo char(2),
    p_clave_carrera char(3), p_cupo integer, p_oportunidad integer, p_tipo_modalidad integer, p_plan integer,
    p_clave_carrera_materia char(3), p_generacion integer, p_fecha_inscripcion timestamp, p_inserto varchar,
    p_clave_materia_revalidacion_normal integer)
returns integer language plpgsql as $$
begin
    if not exists (select 1 from ProfesoresMateriasHorario h
                   where h.clave_materia = p_clave_materia and h.clave_grupo = p_clave_grupo
                     and h.clave_ciclo_escolar = p_ciclo and h.periodo = p_periodo) then
        return 12;
    end if;
    if (select count(*) from AlumnosInscripciones a
        where a.clave_materia = p_clave_materia and a.clave_grupo = p_clave_grupo
          and a.clave_ciclo_escolar = p_ciclo and a.periodo = p_periodo) >= p_cupo then
        return 0;
    end if;
    insert into AlumnosInscripciones values (p_clave_unica, p_clave_materia, p_clave_grupo, p_ciclo, p_periodo,
        p_clave_carrera, p_oportunidad, p_tipo_modalidad, p_plan, p_generacion, p_fecha_inscripcion, p_inserto,
        p_clave_materia_revalidacion_normal);
    return 1;
exception when others then
    return -1;
end $$;

create or replace function Consulta_Materias() returns table (clave_materia integer, nombre varchar)
language sql stable as $$
    select m.clave_materia, m.nombre from Materias m order by m.clave_materia
$$;

-- The staged groups, then clave_carrera_materia.
create or replace function Consulta_GRUPOS_DUI() returns setof refcursor
language plpgsql as $$
declare grupos refcursor; carrera refcursor;
begin
    open grupos for select * from GRUPOS_DUI order by id;
    open carrera for select clave_carrera_materia from facultad;
    return next grupos;
    return next carrera;
end $$;

-- 1: the term's English groups deleted; -1: nothing staged; -2: error.
create or replace function Elimina_Ingles_ProfesoresMateriasHorario2(p_ciclo char(9), p_periodo char(2))
returns integer language plpgsql as $$
begin
    if not exists (select 1 from GRUPOS_DUI) then
        return -1;
    end if;
    delete from ProfesoresMateriasHorario h
    where h.clave_ciclo_escolar = p_ciclo and h.periodo = p_periodo and h.clave_materia in (select materias_ingles());
    return 1;
exception when others then
    return -2;
end $$;

create or replace function Inserta_ProfesoresMateriasHorario2(
    p_rpe_profesor integer, p_clave_materia integer, p_clave_grupo char(3), p_clave_ciclo_escolar char(9),
    p_periodo char(2), p_clave_salon varchar, p_dias varchar, p_hora_inicio numeric, p_hora_final numeric,
    p_clave_materia_estatus integer, p_clave_carrera_materia varchar, p_capacidad integer, p_clave_paquete varchar,
    p_capacidad_intermedia integer, p_id_motivo_disponibilidad integer, p_rpe_profesor_sustituye integer,
    p_nombre_salon varchar, p_ubicacion varchar, p_firma integer)
returns integer language plpgsql as $$
begin
    insert into Salones values (p_clave_salon, p_nombre_salon, p_ubicacion) on conflict (clave_salon) do nothing;
    insert into ProfesoresMateriasHorario values (p_rpe_profesor, p_clave_materia, p_clave_grupo, p_clave_ciclo_escolar,
        p_periodo, p_clave_salon, p_dias, p_hora_inicio, p_hora_final, p_clave_materia_estatus, p_clave_carrera_materia,
        p_capacidad, p_clave_paquete, p_capacidad_intermedia, p_id_motivo_disponibilidad, p_rpe_profesor_sustituye, p_firma);
    return 1;
exception when others then
    return -1;
end $$;
