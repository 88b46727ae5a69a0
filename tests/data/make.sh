#!/bin/sh
# Makes the test shapefiles from the CSV files beside it with Debian's ogr2ogr (gdal-bin):
# a flat file and a Z file (with M for points) of each.
cd "$(dirname "$0")"
for f in polygons lines points; do
    ogr2ogr -f "ESRI Shapefile" $f.shp $f.csv -oo GEOM_POSSIBLE_NAMES=WKT -oo KEEP_GEOM_COLUMNS=NO -dim XY
    ogr2ogr -f "ESRI Shapefile" ${f}z.shp $f.csv -oo GEOM_POSSIBLE_NAMES=WKT -oo KEEP_GEOM_COLUMNS=NO
done
