/* Stand-in for the Windows PDF-to-image library pdf2image.dll: Mono loads libpdf2image.so for it.
   Written from MainFrame's calls, with only the members that it calls. Poppler opens and renders
   the pages; libjpeg and libtiff write them. Values and codes are MainFrame's constants. */
#include <limits.h>
#include <stdio.h>
#include <string.h>
#include <unistd.h>
#include <jpeglib.h>
#include <poppler.h>
#include <tiffio.h>

#define AP_PROP_OUTDIR 1
#define AP_PROP_PREFIX 2
#define AP_PROP_IMAGETYPE 5
#define AP_PROP_XDPI 7
#define AP_PROP_YDPI 8
#define AP_PROP_QUALITY 9
#define AP_PROP_COMPRESSION 10
#define AP_PROP_MULTIPAGES 11
#define AP_PROP_PAGECOUNT 20

#define AP_TIFF_COMPRESSION_LZW 1

#define AP_IMAGE_JPG 4
#define AP_IMAGE_TIF 7

#define RTN_OK 1
#define ERR_OVER_MAXTHREADS -1
#define ERR_FILE_UNEXIST -2
#define ERR_FILE_DAMAGED -3
#define ERR_FILE_RESTRICTED -4
#define ERR_INVALID_PAGE -5
#define ERR_CONVERT_FAILURE -8
#define ERR_INVALID_HANDLE -10

#define MAX_DOCUMENTS 16

typedef struct {
    PopplerDocument *doc;
    char outdir[PATH_MAX];
    char prefix[PATH_MAX];
    int imagetype, xdpi, ydpi, quality, compression, multipages;
    TIFF *tiff; /* the multipage file that the pages go into, until apClose */
} Document;

/* The fixed table of open documents; a handle is its index plus one. */
static Document documents[MAX_DOCUMENTS];

static Document *find(int handle)
{
    if (handle < 1 || handle > MAX_DOCUMENTS || !documents[handle - 1].doc)
        return NULL;
    return &documents[handle - 1];
}

int apOpen(const char *file, const char *ownerPw, const char *userPw)
{
    int handle;
    for (handle = 1; handle <= MAX_DOCUMENTS && documents[handle - 1].doc; handle++)
        ;
    if (handle > MAX_DOCUMENTS)
        return ERR_OVER_MAXTHREADS;
    if (access(file, F_OK) != 0)
        return ERR_FILE_UNEXIST;

    GFile *gfile = g_file_new_for_path(file);
    const char *passwords[] = {userPw, ownerPw};
    PopplerDocument *doc = NULL;
    gboolean encrypted = FALSE;
    for (int i = 0; i < 2 && !doc; i++) {
        GError *error = NULL;
        doc = poppler_document_new_from_gfile(gfile, passwords[i], NULL, &error);
        if (error) {
            encrypted = g_error_matches(error, POPPLER_ERROR, POPPLER_ERROR_ENCRYPTED);
            g_error_free(error);
        }
    }
    g_object_unref(gfile);
    if (!doc)
        return encrypted ? ERR_FILE_RESTRICTED : ERR_FILE_DAMAGED;

    Document *d = &documents[handle - 1];
    memset(d, 0, sizeof *d);
    d->doc = doc;
    strcpy(d->outdir, ".");
    d->xdpi = d->ydpi = 72;
    d->quality = 75;
    return handle;
}

int apSetProperty(int handle, int index, const char *lpValue, int nValue, int nOther)
{
    Document *d = find(handle);
    if (!d)
        return ERR_INVALID_HANDLE;
    switch (index) {
    case AP_PROP_OUTDIR: g_strlcpy(d->outdir, lpValue, sizeof d->outdir); break;
    case AP_PROP_PREFIX: g_strlcpy(d->prefix, lpValue, sizeof d->prefix); break;
    case AP_PROP_IMAGETYPE: d->imagetype = nValue; break;
    case AP_PROP_XDPI: d->xdpi = nValue; break;
    case AP_PROP_YDPI: d->ydpi = nValue; break;
    case AP_PROP_QUALITY: d->quality = nValue; break;
    case AP_PROP_COMPRESSION: d->compression = nValue; break;
    case AP_PROP_MULTIPAGES: d->multipages = nValue != 0; break;
    }
    return RTN_OK;
}

int apGetProperty(int handle, int index, char *lpValue, int *nValue)
{
    Document *d = find(handle);
    if (!d)
        return ERR_INVALID_HANDLE;
    if (index == AP_PROP_PAGECOUNT)
        *nValue = poppler_document_get_n_pages(d->doc);
    return RTN_OK;
}

/* Row y of the rendered page as 8-bit RGB. */
static void rgb_row(cairo_surface_t *surface, int y, unsigned char *row)
{
    guint32 *source = (guint32 *)(cairo_image_surface_get_data(surface)
                                  + y * cairo_image_surface_get_stride(surface));
    for (int x = 0; x < cairo_image_surface_get_width(surface); x++) {
        row[3 * x] = source[x] >> 16;
        row[3 * x + 1] = source[x] >> 8;
        row[3 * x + 2] = source[x];
    }
}

/* The page as PREFIX<page>.jpg. */
static int write_jpeg(Document *d, int page, cairo_surface_t *surface)
{
    char *path = g_strdup_printf("%s/%s%d.jpg", d->outdir, d->prefix, page);
    FILE *out = fopen(path, "wb");
    g_free(path);
    if (!out)
        return ERR_CONVERT_FAILURE;
    struct jpeg_compress_struct jpeg;
    struct jpeg_error_mgr errors;
    jpeg.err = jpeg_std_error(&errors);
    jpeg_create_compress(&jpeg);
    jpeg_stdio_dest(&jpeg, out);
    jpeg.image_width = cairo_image_surface_get_width(surface);
    jpeg.image_height = cairo_image_surface_get_height(surface);
    jpeg.input_components = 3;
    jpeg.in_color_space = JCS_RGB;
    jpeg_set_defaults(&jpeg);
    jpeg_set_quality(&jpeg, d->quality, TRUE);
    jpeg.density_unit = 1;
    jpeg.X_density = d->xdpi;
    jpeg.Y_density = d->ydpi;
    jpeg_start_compress(&jpeg, TRUE);

    JSAMPLE *row = g_malloc(jpeg.image_width * 3);
    while (jpeg.next_scanline < jpeg.image_height) {
        rgb_row(surface, jpeg.next_scanline, row);
        jpeg_write_scanlines(&jpeg, &row, 1);
    }
    g_free(row);
    jpeg_finish_compress(&jpeg);
    jpeg_destroy_compress(&jpeg);
    return fclose(out) == 0 ? RTN_OK : ERR_CONVERT_FAILURE;
}

/* The page as PREFIX<page>.tif or, with MULTIPAGES on, as the next page of PREFIX.tif. */
static int write_tiff(Document *d, int page, cairo_surface_t *surface)
{
    TIFF *tiff = d->tiff;
    if (!tiff) {
        char *path = d->multipages ? g_strdup_printf("%s/%s.tif", d->outdir, d->prefix)
                                   : g_strdup_printf("%s/%s%d.tif", d->outdir, d->prefix, page);
        tiff = TIFFOpen(path, "w");
        g_free(path);
        if (!tiff)
            return ERR_CONVERT_FAILURE;
    }
    int width = cairo_image_surface_get_width(surface);
    int height = cairo_image_surface_get_height(surface);
    TIFFSetField(tiff, TIFFTAG_IMAGEWIDTH, width);
    TIFFSetField(tiff, TIFFTAG_IMAGELENGTH, height);
    TIFFSetField(tiff, TIFFTAG_BITSPERSAMPLE, 8);
    TIFFSetField(tiff, TIFFTAG_SAMPLESPERPIXEL, 3);
    TIFFSetField(tiff, TIFFTAG_PHOTOMETRIC, PHOTOMETRIC_RGB);
    TIFFSetField(tiff, TIFFTAG_PLANARCONFIG, PLANARCONFIG_CONTIG);
    TIFFSetField(tiff, TIFFTAG_COMPRESSION,
                 d->compression == AP_TIFF_COMPRESSION_LZW ? COMPRESSION_LZW : COMPRESSION_NONE);
    TIFFSetField(tiff, TIFFTAG_RESOLUTIONUNIT, RESUNIT_INCH);
    TIFFSetField(tiff, TIFFTAG_XRESOLUTION, (float)d->xdpi);
    TIFFSetField(tiff, TIFFTAG_YRESOLUTION, (float)d->ydpi);
    TIFFSetField(tiff, TIFFTAG_ROWSPERSTRIP, TIFFDefaultStripSize(tiff, 0));

    int ok = 1;
    unsigned char *row = g_malloc(width * 3);
    for (int y = 0; y < height && ok; y++) {
        rgb_row(surface, y, row);
        ok = TIFFWriteScanline(tiff, row, y, 0) == 1;
    }
    g_free(row);
    ok = ok && TIFFWriteDirectory(tiff);
    if (d->multipages)
        d->tiff = tiff;
    else
        TIFFClose(tiff);
    return ok ? RTN_OK : ERR_CONVERT_FAILURE;
}

int apConvertPage(int handle, int page)
{
    Document *d = find(handle);
    if (!d)
        return ERR_INVALID_HANDLE;
    if (page < 1 || page > poppler_document_get_n_pages(d->doc))
        return ERR_INVALID_PAGE;
    if ((d->imagetype != AP_IMAGE_JPG && d->imagetype != AP_IMAGE_TIF)
        || g_mkdir_with_parents(d->outdir, 0777) != 0)
        return ERR_CONVERT_FAILURE;

    /* The page on white, at XDPI x YDPI dots per inch; a PDF point is 1/72 inch. */
    PopplerPage *p = poppler_document_get_page(d->doc, page - 1);
    double width, height;
    poppler_page_get_size(p, &width, &height);
    cairo_surface_t *surface = cairo_image_surface_create(CAIRO_FORMAT_RGB24,
        (int)(width * d->xdpi / 72 + 0.5), (int)(height * d->ydpi / 72 + 0.5));
    cairo_t *cr = cairo_create(surface);
    cairo_set_source_rgb(cr, 1, 1, 1);
    cairo_paint(cr);
    cairo_scale(cr, d->xdpi / 72.0, d->ydpi / 72.0);
    poppler_page_render(p, cr);
    cairo_destroy(cr);
    g_object_unref(p);
    cairo_surface_flush(surface);

    int result = d->imagetype == AP_IMAGE_TIF ? write_tiff(d, page, surface)
                                              : write_jpeg(d, page, surface);
    cairo_surface_destroy(surface);
    return result;
}

int apClose(int handle)
{
    Document *d = find(handle);
    if (!d)
        return ERR_INVALID_HANDLE;
    if (d->tiff)
        TIFFClose(d->tiff);
    g_object_unref(d->doc);
    d->doc = NULL;
    return RTN_OK;
}
