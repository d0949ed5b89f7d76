/*
 * Stand-in for a property of Windows' GDI+: text can be measured and drawn from two UI threads at
 * once. Mono's libgdiplus draws text through one Pango font map that is not safe across threads,
 * and the program runs the splash and the panel on a thread each, so libgdiplus crashes at random.
 * Built into libuser32.so, which LD_PRELOAD loads first, this file takes each Pango call that
 * libgdiplus makes and runs it under one lock. Every one of them takes at most six integer or
 * pointer arguments and returns an integer, a pointer or nothing, so one x86-64 forwarder fits all.
 * libgdiplus also publishes its installed font collection before that collection has its font map,
 * and a font made on the other thread meanwhile gets none; its own calls to
 * GdipNewInstalledFontCollection come here too and run under the same lock.
 */
#define _GNU_SOURCE
#include <dlfcn.h>
#include <pthread.h>

static pthread_mutex_t pango_lock = PTHREAD_RECURSIVE_MUTEX_INITIALIZER_NP;

#define SERIALIZED(name)                                                                  \
    void *name(void *a, void *b, void *c, void *d, void *e, void *f)                      \
    {                                                                                     \
        static void *(*real)(void *, void *, void *, void *, void *, void *);             \
        void *result;                                                                     \
        pthread_mutex_lock(&pango_lock);                                                  \
        if (!real) real = (void *(*)(void *, void *, void *, void *, void *, void *))     \
            dlsym(RTLD_NEXT, #name);                                                      \
        result = real(a, b, c, d, e, f);                                                  \
        pthread_mutex_unlock(&pango_lock);                                                \
        return result;                                                                    \
    }

SERIALIZED(GdipNewInstalledFontCollection)
SERIALIZED(pango_attr_fallback_new)
SERIALIZED(pango_attr_list_insert)
SERIALIZED(pango_attr_list_new)
SERIALIZED(pango_attr_list_ref)
SERIALIZED(pango_attr_list_unref)
SERIALIZED(pango_attr_strikethrough_new)
SERIALIZED(pango_attr_underline_new)
SERIALIZED(pango_cairo_font_map_new_for_font_type)
SERIALIZED(pango_cairo_layout_path)
SERIALIZED(pango_cairo_show_layout)
SERIALIZED(pango_cairo_update_context)
SERIALIZED(pango_cairo_update_layout)
SERIALIZED(pango_context_set_base_dir)
SERIALIZED(pango_context_set_base_gravity)
SERIALIZED(pango_context_set_gravity_hint)
SERIALIZED(pango_fc_font_map_set_config)
SERIALIZED(pango_font_description_free)
SERIALIZED(pango_font_description_new)
SERIALIZED(pango_font_description_set_family)
SERIALIZED(pango_font_description_set_size)
SERIALIZED(pango_font_description_set_style)
SERIALIZED(pango_font_description_set_weight)
SERIALIZED(pango_font_get_hb_font)
SERIALIZED(pango_font_map_create_context)
SERIALIZED(pango_font_map_get_type)
SERIALIZED(pango_font_map_load_font)
SERIALIZED(pango_layout_context_changed)
SERIALIZED(pango_layout_get_attributes)
SERIALIZED(pango_layout_get_iter)
SERIALIZED(pango_layout_get_pixel_extents)
SERIALIZED(pango_layout_get_text)
SERIALIZED(pango_layout_index_to_pos)
SERIALIZED(pango_layout_iter_at_last_line)
SERIALIZED(pango_layout_iter_free)
SERIALIZED(pango_layout_iter_get_char_extents)
SERIALIZED(pango_layout_iter_get_index)
SERIALIZED(pango_layout_iter_get_line_readonly)
SERIALIZED(pango_layout_iter_get_line_yrange)
SERIALIZED(pango_layout_iter_next_char)
SERIALIZED(pango_layout_iter_next_line)
SERIALIZED(pango_layout_new)
SERIALIZED(pango_layout_set_alignment)
SERIALIZED(pango_layout_set_attributes)
SERIALIZED(pango_layout_set_auto_dir)
SERIALIZED(pango_layout_set_ellipsize)
SERIALIZED(pango_layout_set_font_description)
SERIALIZED(pango_layout_set_height)
SERIALIZED(pango_layout_set_tabs)
SERIALIZED(pango_layout_set_text)
SERIALIZED(pango_layout_set_width)
SERIALIZED(pango_layout_set_wrap)
SERIALIZED(pango_tab_array_free)
SERIALIZED(pango_tab_array_new)
SERIALIZED(pango_tab_array_set_tab)
