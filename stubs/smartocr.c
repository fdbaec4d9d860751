/*
 * Replacement for the native OCR engine (SmartOCR_SDK.dll) that both demo programs were
 * written for, which can't be had here. It exports the OCR_ functions the programs call and
 * hands the OCR work on to Tesseract and leptonica. Every function returns -1 on error.
 *
 * Region templates are plain text: one region a line, "left top width height" in pixels.
 * OCR_ExportDocument's last three arguments carry no meaning here and are ignored.
 * Paths may arrive with Windows separators: '\' is read as '/'.
 */
#include <stdio.h>
#include <stdlib.h>
#include <string.h>
#include <leptonica/allheaders.h>
#include <tesseract/capi.h>

#define OCR_EVENT_PAGE_PROGRESS 7
#define OCR_EVENT_ALL_PROGRESS 8

typedef int (*OcrProgressCallback)(int event, double progress, void *data);

typedef struct {
    int left, top, width, height;
    char *text; /* NULL until recognized */
} Region;

typedef struct {
    PIX *pix;
    Region *regions;
    int regionCount;
    char *text; /* the whole page's text, NULL until recognized */
} Page;

static TessBaseAPI *api;
static Page *pages;
static int pageCount;

/* the recognition that runs now: its callback and the share of the progress it covers */
static OcrProgressCallback progressCallback;
static void *progressData;
static int progressEvent;
static double progressStart, progressSpan;
static int cancelled;

static char *unix_path(const char *path)
{
    char *copy = strdup(path), *p;
    for (p = copy; *p; p++)
        if (*p == '\\')
            *p = '/';
    return copy;
}

/* reports progress (0..100 of the current part) and notes a cancel asked for by the callback */
static void report(double percent)
{
    if (progressCallback && progressCallback(progressEvent, progressStart + progressSpan * percent / 100.0, progressData) == -1)
        cancelled = 1;
}

static bool tess_progress(ETEXT_DESC *monitor, int left, int right, int top, int bottom)
{
    report(TessMonitorGetProgress(monitor));
    return true;
}

static bool tess_cancel(void *unused, int words)
{
    return cancelled;
}

static void clear_results(Page *page)
{
    int i;
    for (i = 0; i < page->regionCount; i++) {
        free(page->regions[i].text);
        page->regions[i].text = NULL;
    }
    free(page->text);
    page->text = NULL;
}

static void free_page(Page *page)
{
    clear_results(page);
    free(page->regions);
    pixDestroy(&page->pix);
}

/* recognizes the part of the image that is set, trimming the trailing line breaks */
static char *recognize(void)
{
    ETEXT_DESC *monitor = TessMonitorCreate();
    char *text = NULL, *copy;
    size_t length;
    TessMonitorSetProgressFunc(monitor, tess_progress);
    TessMonitorSetCancelFunc(monitor, tess_cancel);
    report(0);
    if (!cancelled && TessBaseAPIRecognize(api, monitor) == 0 && !cancelled) {
        report(100);
        if (!cancelled && (text = TessBaseAPIGetUTF8Text(api)) != NULL) {
            length = strlen(text);
            while (length > 0 && (text[length - 1] == '\n' || text[length - 1] == ' '))
                length--;
            copy = strndup(text, length);
            TessDeleteText(text);
            text = copy;
        }
    }
    TessMonitorDelete(monitor);
    return text;
}

static int recognize_page(int pageIndex)
{
    Page *page;
    size_t length = 0;
    int i;
    double start = progressStart, span = progressSpan;

    if (!api || pageIndex < 0 || pageIndex >= pageCount)
        return -1;
    page = &pages[pageIndex];
    clear_results(page);

    if (page->regionCount == 0) {
        TessBaseAPISetImage2(api, page->pix);
        page->text = recognize();
        return page->text ? 0 : -1;
    }
    for (i = 0; i < page->regionCount; i++) {
        Region *region = &page->regions[i];
        /* each region is cut out: Tesseract's own SetRectangle misreads regions as wide as the page */
        BOX *box = boxCreate(region->left, region->top, region->width, region->height);
        PIX *clip = pixClipRectangle(page->pix, box, NULL);
        boxDestroy(&box);
        progressStart = start + span * i / page->regionCount;
        progressSpan = span / page->regionCount;
        if (clip) {
            TessBaseAPISetImage2(api, clip);
            region->text = recognize();
            pixDestroy(&clip);
        }
        if (!region->text) {
            clear_results(page);
            return -1;
        }
        length += strlen(region->text) + 1;
    }
    page->text = calloc(1, length + 1);
    for (i = 0; i < page->regionCount; i++) {
        strcat(page->text, page->regions[i].text);
        strcat(page->text, "\n");
    }
    return 0;
}

static void start_progress(OcrProgressCallback callback, void *data, int event)
{
    progressCallback = callback;
    progressData = data;
    progressEvent = event;
    progressStart = 0;
    progressSpan = 100;
    cancelled = 0;
}

int OCR_Init(const char *a, const char *b, const char *redistsPath, const char *d)
{
    char *dataPath = redistsPath && *redistsPath ? unix_path(redistsPath) : NULL;
    int result;
    if (api)
        TessBaseAPIDelete(api);
    api = TessBaseAPICreate();
    result = TessBaseAPIInit3(api, dataPath, "eng");
    free(dataPath);
    if (result != 0) {
        TessBaseAPIDelete(api);
        api = NULL;
        return -1;
    }
    return 0;
}

int OCR_AddPageFromImage(const char *imageFile)
{
    char *path;
    PIX *pix;
    Page *grown;

    if (!imageFile)
        return -1;
    path = unix_path(imageFile);
    pix = pixRead(path);
    free(path);
    if (!pix)
        return -1;
    grown = realloc(pages, (pageCount + 1) * sizeof(Page));
    if (!grown) {
        pixDestroy(&pix);
        return -1;
    }
    pages = grown;
    memset(&pages[pageCount], 0, sizeof(Page));
    pages[pageCount].pix = pix;
    return pageCount++;
}

int OCR_RemoveAllPages(void)
{
    int i;
    for (i = 0; i < pageCount; i++)
        free_page(&pages[i]);
    free(pages);
    pages = NULL;
    pageCount = 0;
    return 0;
}

int OCR_LoadRegionTemplate(const char *templateFile, int pageIndex)
{
    char *path, line[256];
    FILE *file;
    Region *regions = NULL, *grown;
    int count = 0, i, end, parsed;

    if (!templateFile || pageCount == 0 || pageIndex < -1 || pageIndex >= pageCount)
        return -1;
    path = unix_path(templateFile);
    file = fopen(path, "r");
    free(path);
    if (!file)
        return -1;
    while (fgets(line, sizeof line, file)) {
        Region region = { 0 };
        if (strspn(line, " \t\r\n") == strlen(line))
            continue;
        parsed = sscanf(line, "%d %d %d %d %n", &region.left, &region.top, &region.width, &region.height, &end);
        grown = parsed == 4 && line[end] == '\0' && region.width > 0 && region.height > 0
            ? realloc(regions, (count + 1) * sizeof(Region)) : NULL;
        if (!grown) {
            free(regions);
            fclose(file);
            return -1;
        }
        regions = grown;
        regions[count++] = region;
    }
    fclose(file);

    for (i = 0; i < pageCount; i++) {
        if (pageIndex != -1 && i != pageIndex)
            continue;
        clear_results(&pages[i]);
        free(pages[i].regions);
        pages[i].regions = count ? malloc(count * sizeof(Region)) : NULL;
        if (count)
            memcpy(pages[i].regions, regions, count * sizeof(Region));
        pages[i].regionCount = count;
    }
    free(regions);
    return 0;
}

int OCR_RecognizePage(int pageIndex, OcrProgressCallback callback, void *data)
{
    start_progress(callback, data, OCR_EVENT_PAGE_PROGRESS);
    return recognize_page(pageIndex);
}

int OCR_RecognizeAllPages(OcrProgressCallback callback, void *data)
{
    int i;
    if (pageCount == 0)
        return -1;
    start_progress(callback, data, OCR_EVENT_ALL_PROGRESS);
    for (i = 0; i < pageCount; i++) {
        progressStart = 100.0 * i / pageCount;
        progressSpan = 100.0 / pageCount;
        if (recognize_page(i) == -1)
            return -1;
    }
    return 0;
}

int OCR_GetRegionCountInPage(int pageIndex)
{
    if (pageIndex < 0 || pageIndex >= pageCount)
        return -1;
    return pages[pageIndex].regionCount;
}

int OCR_GetRecognizedTextFromPageRegion(int pageIndex, int regionIndex, char *buffer, int length)
{
    const char *text;
    int needed;

    if (pageIndex < 0 || pageIndex >= pageCount || regionIndex < 0 || regionIndex >= pages[pageIndex].regionCount)
        return -1;
    text = pages[pageIndex].regions[regionIndex].text;
    if (!text)
        return -1;
    needed = (int)strlen(text) + 1; /* with the terminating zero */
    if (!buffer)
        return needed;
    if (length <= 0)
        return -1;
    if (needed > length)
        needed = length;
    memcpy(buffer, text, needed - 1);
    buffer[needed - 1] = '\0';
    return needed;
}

/* writes the text as a plain RTF document, for the RTF and DOC formats */
static int write_rtf(const char *path)
{
    FILE *file = fopen(path, "w");
    const unsigned char *p;
    int i;

    if (!file)
        return -1;
    fputs("{\\rtf1\\ansi\\deff0{\\fonttbl{\\f0 Times New Roman;}}\\f0\\fs24\n", file);
    for (i = 0; i < pageCount; i++) {
        if (!pages[i].text)
            continue;
        for (p = (const unsigned char *)pages[i].text; *p; p++) {
            if (*p == '\\' || *p == '{' || *p == '}')
                fprintf(file, "\\%c", *p);
            else if (*p == '\n')
                fputs("\\par\n", file);
            else if (*p < 0x80)
                fputc(*p, file);
            else { /* a UTF-8 sequence becomes one \u code */
                int extra = *p >= 0xF0 ? 3 : *p >= 0xE0 ? 2 : 1;
                long code = *p & (0x3F >> extra);
                while (extra-- > 0 && (p[1] & 0xC0) == 0x80)
                    code = (code << 6) | (*++p & 0x3F);
                if (code > 0xFFFF)
                    fputc('?', file);
                else
                    fprintf(file, "\\u%ld?", code > 0x7FFF ? code - 0x10000 : code);
            }
        }
        fputs("\\page\n", file);
    }
    fputs("}\n", file);
    return fclose(file) == 0 ? 0 : -1;
}

int OCR_ExportDocument(const char *outputFile, int format, int a, int b, int c)
{
    static const char *extensions[] = { NULL, ".rtf", ".doc", ".pdf", ".html", ".txt" };
    TessResultRenderer *renderer;
    char *base, *path;
    int i, recognized = 0, result = 0;

    for (i = 0; i < pageCount; i++)
        recognized |= pages[i].text != NULL;
    if (!api || !outputFile || format < 1 || format > 5 || !recognized)
        return -1;
    base = unix_path(outputFile);
    path = malloc(strlen(base) + 8);
    sprintf(path, "%s%s", base, extensions[format]);
    if (format <= 2) {
        result = write_rtf(path);
        free(path);
        free(base);
        return result;
    }

    /* Tesseract's renderers work from the engine's state, so each recognized page is read again */
    renderer = format == 3 ? TessPDFRendererCreate(base, TessBaseAPIGetDatapath(api), FALSE)
             : format == 4 ? TessHOcrRendererCreate(base)
             : TessTextRendererCreate(base);
    if (!renderer || !TessResultRendererBeginDocument(renderer, "OCR"))
        result = -1;
    for (i = 0; result == 0 && i < pageCount; i++) {
        if (!pages[i].text)
            continue;
        TessBaseAPISetImage2(api, pages[i].pix);
        if (TessBaseAPIRecognize(api, NULL) != 0 || !TessResultRendererAddImage(renderer, api))
            result = -1;
    }
    if (renderer && result == 0 && !TessResultRendererEndDocument(renderer))
        result = -1;
    if (renderer)
        TessDeleteResultRenderer(renderer);
    if (result == 0 && format == 4) { /* the hOCR renderer names its file .hocr */
        char *hocr = malloc(strlen(base) + 6);
        sprintf(hocr, "%s.hocr", base);
        result = rename(hocr, path) == 0 ? 0 : -1;
        free(hocr);
    }
    free(path);
    free(base);
    return result;
}

int OCR_ReleaseAll(void)
{
    OCR_RemoveAllPages();
    if (api) {
        TessBaseAPIEnd(api);
        TessBaseAPIDelete(api);
        api = NULL;
    }
    return 0;
}
