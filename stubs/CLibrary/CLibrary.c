/* Stand-in for the native digit classifier CLibrary.dll of DirectoryMonitorService (001).
   Adding99(x): start-up library check. digitAnalysis(modelFolder, imageFile): compares the P5 PGM
   imageFile with one template per digit (modelFolder + "<d>.pgm", P2 or P5, scaled to the image's size)
   and returns a pointer to 10 float confidences (digits 0-9, summing to 1): a softmax of each template's
   best correlation with the image over vertical shifts of up to half a digit (a wheel between two digits). */
#include <math.h>
#include <stdio.h>
#include <stdlib.h>

int Adding99(int x)
{
    return x + 99;
}

/* Reads a P2 or P5 PGM; returns the pixels (malloc'd) or NULL. */
static unsigned char *read_pgm(const char *path, int *w, int *h)
{
    FILE *f = fopen(path, "rb");
    char magic[3] = {0};
    int maxval, c, i;
    unsigned char *pix;
    if (!f) return NULL;
    if (fscanf(f, "%2s", magic) != 1 || magic[0] != 'P' || (magic[1] != '2' && magic[1] != '5')) { fclose(f); return NULL; }
    for (i = 0; i < 3; i++) {
        while ((c = fgetc(f)) == '#' || c == ' ' || c == '\n' || c == '\r' || c == '\t')
            if (c == '#') while ((c = fgetc(f)) != '\n' && c != EOF) ;
        ungetc(c, f);
        if (fscanf(f, "%d", i == 0 ? w : i == 1 ? h : &maxval) != 1) { fclose(f); return NULL; }
    }
    fgetc(f); /* the single whitespace before the raster */
    pix = malloc((size_t)*w * *h);
    for (i = 0; i < *w * *h; i++) {
        int v = 0;
        if (magic[1] == '5') v = fgetc(f);
        else if (fscanf(f, "%d", &v) != 1) v = EOF;
        if (v == EOF) { free(pix); fclose(f); return NULL; }
        pix[i] = (unsigned char)(v * 255 / (maxval > 0 ? maxval : 255));
    }
    fclose(f);
    return pix;
}

/* Pearson correlation of the image with the template scaled (nearest neighbour) to the image's size and
   moved down by shift rows (rows moved in from outside are 0): a wheel caught between two digits. */
static double correlate(const unsigned char *img, int w, int h, const unsigned char *tpl, int tw, int th, int shift)
{
    double sa = 0, sb = 0, saa = 0, sbb = 0, sab = 0, n = (double)w * h, cov, va, vb;
    int x, y;
    for (y = 0; y < h; y++)
        for (x = 0; x < w; x++) {
            double a = img[y * w + x], b = y - shift < 0 || y - shift >= h ? 0 : tpl[((y - shift) * th / h) * tw + x * tw / w];
            sa += a; sb += b; saa += a * a; sbb += b * b; sab += a * b;
        }
    cov = sab - sa * sb / n; va = saa - sa * sa / n; vb = sbb - sb * sb / n;
    return va > 0 && vb > 0 ? cov / sqrt(va * vb) : 0;
}

float *digitAnalysis(const char *modelFolder, const char *imageFile)
{
    static __thread float confidence[10]; /* per calling thread: the service may analyse two images at once */
    double score[10], sum = 0;
    int w, h, d;
    unsigned char *img = read_pgm(imageFile, &w, &h);
    for (d = 0; d < 10; d++) {
        char path[4096];
        int tw, th, shift;
        double best = -1;
        unsigned char *tpl;
        snprintf(path, sizeof path, "%s%d.pgm", modelFolder, d);
        tpl = img ? read_pgm(path, &tw, &th) : NULL;
        for (shift = -h / 2; tpl && shift <= h / 2; shift++) {
            double r = correlate(img, w, h, tpl, tw, th, shift);
            if (r > best) best = r;
        }
        score[d] = tpl ? exp(5.0 * best) : 0;
        sum += score[d];
        free(tpl);
    }
    for (d = 0; d < 10; d++)
        confidence[d] = sum > 0 ? (float)(score[d] / sum) : 0.1f;
    free(img);
    return confidence;
}
