// Stands in for the admin files of the calling site creator program: the rollover of the buttons.
function ChangeImg(img, src) {
    img.src = src;
    return true;
}
